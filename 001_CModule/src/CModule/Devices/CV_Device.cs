/*
 * Drives a card access controller through a TCVIOACCESS_COM object that, unless replaced, is
 * shared across the process. Connect opens a LAN or serial port, enables mode switching with an
 * all-day time profile and optionally sets the clock, and Disconnect closes the port. GetRecords
 * reads the event log in blocks of up to five entries, turns them into TS_Record items, resolves
 * each card to a user id and may then clear the log through DelRecords. GetUsers fills the
 * CVUserList cache from the device, decoding hex card and password fields, and SetUsers and
 * DelUsers use that cache to find existing entries by user id. The code treats a return code of 0
 * as success for every device call.
 */
using CVIOACCESS_COM;
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using ToolKit;
using telvetix;

namespace CModule.Devices
{
    public class CV_Device : TS_Device, IA_Device, IAreaTreeObject
    {
        /// <summary>
        /// Return code of the last device call made through the field; GetRecords, DelRecords and
        /// GetUsers declare a local ret, so their calls leave this field unchanged.
        /// </summary>
        public int ret;
        /// <summary>
        /// Cache of the device's users in both decoded and raw hex form: created anew by GetUsers,
        /// extended or updated by SetUsers after each successful registration, and searched by
        /// DelUsers.
        /// </summary>
        List<CVUser> CVUserList;

        private TCVIOACCESS_COM _CV = null; 
        public TCVIOACCESS_COM CV
        {
            get 
            {
                // The first read takes the static instance from devices_shared, so every CV_Device
                // that was not given its own object through the setter drives the same COM object.
                if(_CV == null) _CV = devices_shared.CV;
                return _CV; 
            }
            set { _CV = value; }
        }

        public CV_Device()
        {

        }

        public CV_Device(DataRow dr) : base(dr)
        {
        }

        /// <summary>
        /// Returns true only when opening the port, setting the remote address (LAN only) and
        /// enabling mode-switch control all return 0; it raises Connecting first and then Connected
        /// or ConnFailed.
        /// </summary>
        public bool Connect(bool ForceSyncClock = true, bool ping_device = true, int max_latency = 750)
        {
            ret = -1;
            int connMode = 0;
            EReportStatus(DeviceStatusReport.Connecting);
            bool _ok = false;
            try
            {
                int port_param = 0, n_port = 0;
                // LAN maps to mode 2 with the device Port and no extra parameter; RS-232 maps to
                // mode 1 with the COM port and its baud rate. Any other type leaves connMode at 0,
                // so no port is opened.
                switch (connType)
                {
                    case ts_connection_mode.lan:
                        connMode = 2;
                        port_param = 0;
                        n_port = Port;
                        break;
                    case ts_connection_mode.rs232:
                        connMode = 1;
                        port_param = COM_baudrate;
                        n_port = COM_port;
                        break;
                }
                if (connMode > 0)
                {
                    string addrStr = "";
                    // addrStr is passed empty here; for LAN the real address is only supplied
                    // afterwards through CVSetRemoteIPPort.
                    CV.CVOpenPort(connMode, n_port, port_param, ref addrStr, out ret);
                    if (ret == 0)
                    {
                        if (connMode == 2)
                        {
                            /* CVSetRemoteIPPortは機能プリセット1に記憶されます。
                             * ターミナルにアクセスする前に、機能パラメータ設定1をTCP/IP接続構成にする必要があります。 */
                            addrStr = addr;
                            CV.CVSetRemoteIPPort(1, ref addrStr, n_port, 0, out ret);
                        }
                        if (ret == 0)
                        {
                            // Once this returns 0 the connection counts as made: later failures
                            // while writing the time profile or setting the clock do not change
                            // the result.
                            CV.CVModeSwitchControl(0, 1, out ret);
                            if (ret == 0)
                            {
                                _ok = true;

                                /******* TIME-PROFILE DEFAULT SETTING *********
                                 * SET 00:00 - 23:59 for timezone from SUNDAY to SATURDAY 
                                 * FOR THE 24/7 working DEFAULT **/
                                string strStartTime = "00000000";
                                string strEndTime = "00002359";
                                string strStartTime2 = "00000000";
                                // Writes the same profile for indices 0 through 7, eight calls in
                                // all; ret ends up holding only the last call's result and is not
                                // checked.
                                for (int i = 0; i <= 7; i++)
                                {
                                    CV.CVSetModeSwitchTime(0, i, strStartTime, strEndTime, strStartTime2, out ret);
                                }

                                // The boolean from SyncClock is ignored, so a clock that fails to
                                // set still leaves Connect returning true.
                                if (ForceSyncClock)
                                {
                                    SyncClock(); // set the time (now, localtime)
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // The exception is only logged; the failure handling below then closes the port or
                // reports ConnFailed.
                tsglobal.WriteLog("Ex[CV->Connect]:" + ex.Message, true);
                _ok = false;
            }

            // A failure only closes the port when a connection mode was chosen; an unknown
            // connection type reports ConnFailed without closing it.
            if (!_ok && connMode > 0)
            {
                Console.WriteLine("CV->Connect: [" + addr + "] connessione fallita");
                Disconnect(DeviceStatusReport.ConnFailed);
            }
            else if (!_ok)
                EReportStatus(DeviceStatusReport.ConnFailed);
            else
            {
                EReportStatus(DeviceStatusReport.Connected);
            }

            return _ok;
        }

        /// <summary>
        /// Closes the port and raises the given status; passing Unknown closes silently, which
        /// Connect relies on only by passing ConnFailed. Any exception from the COM call is
        /// swallowed.
        /// </summary>
        public void Disconnect(DeviceStatusReport EventToRaise = DeviceStatusReport.Disconnected)
        {
            try
            {
                ret = -1;
                CV.CVClosePort(out ret);
                if (EventToRaise != DeviceStatusReport.Unknown) EReportStatus(EventToRaise);
            }
            catch { }
        }
        /// <summary>
        /// The flag is static in devices_shared, so it is one flag for every CV_Device; these three
        /// methods only read or set it and neither wait nor check before setting.
        /// </summary>
        public bool IsResourceFree() { return !devices_shared.occupato_CV; }
        public void OccupyResource()
        {
            Console.WriteLine(string.Format("{0}[{1}]: occupato_CV = TRUE", devName, devNum));
            devices_shared.occupato_CV = true;
        }
        public void FreeResource()
        {
            Console.WriteLine(string.Format("{0}[{1}]: occupato_CV = FALSE", devName, devNum));
            devices_shared.occupato_CV = false;
        }

        /// <summary>
        /// Stores the device's record count in info.iRec only when the read returns 0, creating
        /// info if needed; the count later guards DelRecords.
        /// </summary>
        public bool GetRecordsCount()
        {
            if (info == null)
                info = new TS_Device_info(devType);

            uint _ret = 0;
            CV.CVReadRecordIndexFor_V4XX(0, ref _ret, out ret);
            if (ret == 0) info.iRec = (int)_ret;
            return ret == 0;
        }

        /// <summary>
        /// Rebuilds info from scratch each call; any exception discards it (info becomes null) and
        /// the method returns false. Failed reads that do not throw leave their fields at defaults.
        /// </summary>
        public bool GetInfo()
        {
            bool exEvent = false;
            ret = -1;
            info = new TS_Device_info(devType);
            try
            {
                ushort intValue = 0;
                // The boolean result is ignored; a failed count read simply leaves iRec unset.
                GetRecordsCount();

                CV.CVGetUserNumber(0, ref intValue, out ret); // Lettura utenti
                if (ret == 0)
                {
                    info.StrUtenti = intValue.ToString();
                    info.iUsers = intValue;
                }

                // The firmware read's return code is not checked before trimming.
                CV.CVGetVersionInfo(0, ref info.strFW, out ret);
                info.strFW = info.strFW.Trim();

                // Every device of this kind is reported with model "M3".
                info.strmodello = "M3"; // default
            }
            catch
            {
                exEvent = true;
            }
            finally
            {
                if (exEvent)
                {
                    info = null;
                }
            }

            return !exEvent;
        }

        /// <summary>
        /// Returns the parsed records, an empty list when the device has none or the count read
        /// fails, or null when a background download is cancelled. In the background it reports
        /// progress to the CV background worker and may wipe the device log afterwards.
        /// </summary>
        public List<TS_Record> GetRecords(string download_id = "", bool isBackground = false)
        {
            List<TS_Record> list = new List<TS_Record>();
            // Minimum record count at which a complete background download also clears the device
            // log.
            int auto_delete_threshold = tsglobal.Iapp.shortcut_smartsync_clearafter;
            int is_ss_made = 0;
            var bw = new BGW_controller(tsglobal.bgDownload_CV);
            uint recordlen = 0;
            int ret = -1;
            Console.WriteLine("Scarico da " + devicename_for_log + " in corso...");
            // Uses the local ret, so the check before the read loop tests this count call.
            CV.CVReadRecordIndexFor_V4XX(0, ref recordlen, out ret);
            // The count DelRecords checks before it wipes the records read here.
            if (info == null) info = new TS_Device_info(devType);
            info.iRec = (int)recordlen;
            EReportStatus(DeviceStatusReport.GetRecordsStart, (int)recordlen);

            telvetix.ts_directions dir_for_log;
            // Manual and any unlisted direction both map to OpenDoor; the slave mapping below
            // follows the same rules.
            switch (direction)
            {
                case device_direction.manual:
                    dir_for_log = ts_directions.OpenDoor;
                    break;
                case device_direction.entrance:
                    dir_for_log = ts_directions.Entrance;
                    break;
                case device_direction.exit:
                    dir_for_log = ts_directions.Exit;
                    break;
                default:
                    dir_for_log = ts_directions.OpenDoor;
                    break;
            }

            telvetix.ts_directions dir_slave_for_log;
            switch (direction_slave)
            {
                case device_direction.manual:
                    dir_slave_for_log = ts_directions.OpenDoor;
                    break;
                case device_direction.entrance:
                    dir_slave_for_log = ts_directions.Entrance;
                    break;
                case device_direction.exit:
                    dir_slave_for_log = ts_directions.Exit;
                    break;
                default:
                    dir_slave_for_log = ts_directions.OpenDoor;
                    break;
            }


            try
            {
                if (!isBackground) Cursor.Current = Cursors.WaitCursor;
                // When the count read fails or returns zero nothing is read, yet Completed is
                // still raised below.
                if (ret == 0 && recordlen > 0)
                {
                    CVIOACCESS_COM.stFunctionKey functionKey = new CVIOACCESS_COM.stFunctionKey();
                    var event_ = new CVIOACCESS_COM.stEvent();
                    // Each read returns up to five consecutive records, and the inner loop
                    // advances RecordIndex through them. With recordlen 7: the read at 1 yields
                    // records 1–5 and leaves the index at 5, the loop step moves to 6, the read at
                    // 6 yields 6 and 7, slot 8 exceeds recordlen and ends the block.
                    for (uint RecordIndex = 1; RecordIndex <= recordlen; RecordIndex++)
                    {
                        if (tsglobal.STOP_ALL || bw.CancellationPending)
                        {
                            EReportStatus(DeviceStatusReport.Canceling);
                            break;
                        }

                        // Asks for five records per call, matching the five slots of stEvent
                        // unpacked below.
                        sbyte Number = 5;
                        event_ = new stEvent();
                        functionKey = new CVIOACCESS_COM.stFunctionKey();
                        ret = -1;
                        CV.CVReadRecordFor_V4XX(0, RecordIndex, ref Number, out event_, out functionKey, out ret);
                        // A failed read skips only that one index; the loop step then tries the
                        // next index.
                        if (ret == 0)
                        {
                            int rec = (int)RecordIndex;
                            for (int i = 0; i < 5; i++)
                            {
                                // Position of this slot in the whole log; slots past recordlen are
                                // ignored, and RecordIndex is moved forward so the outer loop does
                                // not read them again.
                                int cnt = (rec + i);
                                if (cnt > recordlen) break;
                                if (RecordIndex < cnt) RecordIndex++;
                                TS_Record record = new TS_Record();

                                switch (i)
                                {
                                    case 0:
                                        record.idLog = event_.RecordIndex1;
                                        record.tmp1 = event_.pCardID1;
                                        record.tmp2 = event_.RecordTypeID1.ToString();
                                        record.tmp3 = event_.RecordTime1;
                                        break;
                                    case 1:
                                        record.idLog = event_.RecordIndex2;
                                        record.tmp1 = event_.pCardID2;
                                        record.tmp2 = event_.RecordTypeID2.ToString();
                                        record.tmp3 = event_.RecordTime2;
                                        break;
                                    case 2:
                                        record.idLog = event_.RecordIndex3;
                                        record.tmp1 = event_.pCardID3;
                                        record.tmp2 = event_.RecordTypeID3.ToString();
                                        record.tmp3 = event_.RecordTime3;
                                        break;
                                    case 3:
                                        record.idLog = event_.RecordIndex4;
                                        record.tmp1 = event_.pCardID4;
                                        record.tmp2 = event_.RecordTypeID4.ToString();
                                        record.tmp3 = event_.RecordTime4;
                                        break;
                                    case 4:
                                        record.idLog = event_.RecordIndex5;
                                        record.tmp1 = event_.pCardID5;
                                        record.tmp2 = event_.RecordTypeID5.ToString();
                                        record.tmp3 = event_.RecordTime5;
                                        break;
                                }
                                // Record type 9 takes the slave direction; every other type takes
                                // the main direction.
                                if (record.tmp2.ToInt() == 9)
                                    record.logAction = dir_slave_for_log;
                                else
                                    record.logAction = dir_for_log;

                                record.deviceNum = devNum;
                                record.logCode = 0;
                                record.SetWorkcode(this);
                                record.logMode = 0;
                                try
                                {
                                    // Parsed with the installed UI culture. A time that fails to
                                    // parse drops this record and the remaining slots of the
                                    // block; it is also not counted in is_ss_made, which blocks
                                    // the automatic wipe below.
                                    record.logTime = DateTime.Parse(record.tmp3, System.Globalization.CultureInfo.InstalledUICulture);
                                    list.Add(record.Clone());
                                }
                                catch (Exception ex)
                                {
                                    tsglobal.WriteLog("[Ex]CV->GetRecords: DateTime parse failed. " + ex.Message, false);
                                    break;
                                }

                                if (isBackground)
                                {
                                    if (bw.CancellationPending)
                                        break;
                                    else
                                    {
                                        // Reports about every fifth record: with recordlen 40, the
                                        // 10th record gives 10 * 100 / 40 = 25 percent. The long
                                        // cast keeps the product from overflowing.
                                        if (is_ss_made % 5 == 0)
                                        {
                                            int iperc = (int)((long)is_ss_made * 100 / recordlen);
                                            bw.ReportProgress(iperc, this);
                                        }
                                    }
                                }

                                is_ss_made++;
                            }
                        }
                    }

                    // Second pass after all reads: maps each record's card to a user id, either
                    // from the device's WorkID or from a password match in ts_users.
                    if (list != null && list.Count > 0)
                    {
                        foreach (var item in list)
                        {
                            if (tsglobal.STOP_ALL || bw.CancellationPending)
                            {
                                EReportStatus(DeviceStatusReport.Canceling);
                                break;
                            }

                            #region INFO CARDID
                            CVIOACCESS_COM.CTUSERINFO_VP infoU = new CVIOACCESS_COM.CTUSERINFO_VP();
                            string cardId = item.tmp1;
                            // If the device knows the card and its WorkID is numeric, that WorkID
                            // becomes the user id.
                            CV.CVGetUserRightInf(0, ref cardId, out infoU, out ret);
                            if (ret == 0 && infoU.WorkID.IsNumeric())
                            {
                                item.idUser = tsglobal.CInt(infoU.WorkID);
                            }
                            /* here we can try to match the code with the table if we are able to calculate the card number as pwd */
                            else if (item.tmp1.Replace("F", "0").IsNumeric() && item.tmp1.ToString().Substring(6, 2) == "00")
                            {
                                // Reached for a card whose text, with F read as 0, is numeric and
                                // whose characters 6–7 are "00". This is the form SetUsers writes
                                // for password-only users, so the first six characters hold the
                                // password.
                                string CardPwdCut = item.tmp1.ToString().Substring(0, 6).Replace("F", "0");
                                // The list holds the 6-character cut plus each shorter form made
                                // by dropping a trailing character while the last one is '0', so
                                // "120000" also tries "12000", "1200", "120" and "12", and
                                // "123456" only itself; the first match by idUser wins.
                                string strQ = "SELECT idUser FROM ts_users WHERE (Pwd = '" + CardPwdCut +"'";
                                while (CardPwdCut.Substring(CardPwdCut.Length - 1, 1) == "0")
                                {
                                    CardPwdCut = CardPwdCut.Substring(0, CardPwdCut.Length - 1);
                                    if (CardPwdCut.Length == 0) break;
                                    strQ += " Or Pwd = '" + CardPwdCut + "'";
                                }
                                strQ += ") ORDER BY idUser";

                                // A null result means no matching password, and idUser keeps its
                                // previous value.
                                int? id = mysql.Scalar<int?>(strQ);

                                if (id != null) item.idUser = (int)id;
                            }
                            #endregion

                            EReportStatus(DeviceStatusReport.GetRecordsStep);
                        }
                    }

                    // The log is wiped only after a background run that was not cancelled, reached
                    // the threshold and accounted for every record (is_ss_made equal to
                    // recordlen). DelRecords still refuses if the device count changed meanwhile.
                    if (isBackground && list != null && list.Count > 0 && !bw.CancellationPending
                        && recordlen >= auto_delete_threshold && recordlen > 0
                        && recordlen == is_ss_made)
                    {
                        if (DelRecords() && tsglobal.Iapp.shortcut_smartsync_logger)
                            tsglobal.WriteLog(string.Format("{0}: records wiped by SmartSync [threshold reached: {1}/{2}]", devicename_for_log, recordlen, auto_delete_threshold.ToString()), false);
                    }
                }

                // Completed is also raised after a foreground cancel, since only the background
                // worker's flag is tested here.
                if (!bw.CancellationPending) EReportStatus(DeviceStatusReport.Completed);
            }
            catch (Exception ex)
            {
                // In the foreground the cursor is reset before the message box so the box does not
                // show a wait cursor.
                System.Console.WriteLine("CV->GetRecords [" + addr + "] " + devicename_for_log + " eccezione generata: " + ex.Message);
                if (!isBackground)
                {
                    Cursor.Current = Cursors.Default;
                    MessageBox.Show(ex.Message, "Oops!", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }

                EReportStatus(DeviceStatusReport.Error, ex.Message);
            }

            Cursor.Current = Cursors.Default;
            System.Console.WriteLine("CV->GetRecords: finito");
            // A cancelled background run returns null instead of a partial list, so callers cannot
            // treat it as a full download.
            if (isBackground && bw.CancellationPending)
                list = null;

            return list;
        }

        /// <summary>
        /// Uses local time.
        /// </summary>
        public bool SyncClock()
        {
            return SyncClock(DateTime.Now);
        }

        public bool SyncClock(DateTime date_and_time)
        {
            ret = -1;
            Console.WriteLine(devicename_for_log + ": sync clock with time " + date_and_time.ToString("F"));
            // Builds twelve digits yyMMddHHmmss plus a two-digit day of week converted from
            // DayOfWeek, where Sunday is 00 and Wednesday 03, for fourteen characters in all.
            string date_str = date_and_time.ToString("yyMMddHHmmss");
            string dow = (date_and_time.DayOfWeek).ToInt().ToString().PadLeft(2, '0');
            date_str += dow;
            CV.CVSetTime(0, ref date_str, out ret);
            return ret == 0;
        }

        /// <summary>
        /// Requires info from an earlier count or download. It clears the device log only if the
        /// device still reports the same record count, so records added since that read are not
        /// wiped; otherwise it returns false without clearing.
        /// </summary>
        public bool DelRecords()
        {
            int ret = -1;
            uint original = (uint)info.iRec;
            CV.CVReadRecordIndexFor_V4XX(0, ref original, out ret);
            if (ret == 0 && original == info.iRec)
                CV.CVClearEventInfo(0, out ret);
            else
            {
                Console.WriteLine("CV->DelRecords " + devicename_for_log + ": svuotamento memoria non eseguito");
                return false;
            }
            return ret == 0;
        }

        /// <summary>
        /// Returns null when the device reports no users, on cancel or on exception. Otherwise it
        /// returns all users read, after giving users without a numeric WorkID a new id on the
        /// device.
        /// </summary>
        public List<CTS_User> GetUsers(ref bool Cancel)
        {
            CVUserList = new List<CVUser>();
            ushort UserCount = 0;
            int ret = -1;
            try
            {
                // Upper bound on the user slots scanned; the loop stops earlier once as many users
                // as the device reported have been read.
                int MaxCount = 2000;
                CV.CVGetUserNumber(0, ref UserCount, out ret);
                // The count call's return code is not checked, so a failed call that leaves
                // UserCount at 0 also returns null.
                if (UserCount == 0) return null;

                EReportStatus(DeviceStatusReport.GetUsersStart, (int)UserCount);
                int CountNum = 0;
                for (int i = 1; i <= MaxCount; i++)
                {
                    if (Cancel)
                    {
                        EReportStatus(DeviceStatusReport.Canceling);
                        return null;
                    }
                    CVIOACCESS_COM.CTUSERINFO_VP objUser = new CVIOACCESS_COM.CTUSERINFO_VP();
                    ushort unReadCnt = 0;
                    ushort SegmentID = 0;
                    // Reads slot i's card, password and segment; the full record, including WorkID
                    // and name, comes from CVGetUserRightInf keyed by that card.
                    CV.CVReadUserInfo(0, (ushort)i, ref objUser.CardID,
                        ref objUser.Password, ref SegmentID,
                        ref unReadCnt, out ret);
                    if (ret == 0)
                    {
                        EReportStatus(DeviceStatusReport.GetUsersStep);
                        objUser.SegmentID = (sbyte)SegmentID;
                        CV.CVGetUserRightInf(0, ref objUser.CardID, out objUser, out ret);
                        if (ret == 0)
                        {
                            // A non-numeric WorkID marks the user as unnumbered: id 0 and empty
                            // name, to be renumbered in the second pass.
                            int key =      objUser.WorkID.IsNumeric() ? objUser.WorkID.ToInt() : 0;
                            string name =  objUser.WorkID.IsNumeric() ? objUser.PersonalInfo.Trim() : "";
                            string card =  objUser.CardID;
                            string pwd =   objUser.Password;
                            string hc =    objUser.CardID;
                            string hp =    objUser.Password;

                            // A numeric card ending in "00" at characters 6–7 is a password-only
                            // entry: the card becomes empty and the password is its first six
                            // characters without trailing zeros, so "12340000" gives password
                            // "1234".
                            if (objUser.CardID.IsNumeric() && objUser.CardID.Substring(6, 2) == "00")
                            {
                                card = "";
                                pwd = objUser.CardID.Substring(0, 6);
                                foreach (char chr in pwd.Reverse())
                                {
                                    if (chr != '0') break;
                                    pwd = pwd.Substring(0, pwd.Length - 1);
                                }
                            }
                            else
                            {
                                // A real card is converted from hex to decimal, so "000000FF"
                                // becomes "255".
                                card = Convert.ToInt64(objUser.CardID, 16).ToString();
                                pwd = "";
                                string t = objUser.Password.Trim();
                                // "000000" and "888888" are kept as they are, and "FFFFFF" (no
                                // password) becomes empty.
                                if (t == "000000" || t == "888888" || t == "FFFFFF")
                                {
                                    pwd += objUser.Password.Trim().Replace("FFFFFF", "");
                                }
                                else
                                {
                                    pwd = t;
                                    // Other passwords lose trailing zeros, undoing the right
                                    // padding SetUsers applies: "456000" becomes "456".
                                    foreach (char chr in pwd.Reverse())
                                    {
                                        if (chr != '0') break;
                                        pwd = pwd.Substring(0, pwd.Length - 1);
                                    }
                                }
                            }

                            CountNum++;
                            CVUserList.Add(new CVUser()
                            {
                                UserID = key,
                                UserName = name,
                                GroupID = objUser.SegmentID,
                                Pwd = pwd,
                                Card = card,
                                HexCard = hc,
                                HexPwd = hp
                            });
                        }
                    }

                    // CountNum counts only users read in full, so slots whose reads fail keep the
                    // scan going up to MaxCount.
                    if (CountNum == UserCount) break;
                }

                if (CVUserList.Count > 0)
                {
                    foreach (CVUser u in CVUserList)
                    {
                        if (Cancel)
                        {
                            EReportStatus(DeviceStatusReport.Canceling);
                            return null;
                        }
                        // Picks the smallest id from 1 up that no cached user holds: with ids 1, 2
                        // and 4 present, the scan returns 3.
                        if (u.UserID == 0)
                        {
                            bool found = false;
                            int user_id = 1;
                            do
                            {
                                bool alreadyexists = false;
                                for (int j = 0; j <= CVUserList.Count - 1; j++)
                                {
                                    if (CVUserList[j].UserID == user_id)
                                    {
                                        alreadyexists = true;
                                        user_id++;
                                        break;
                                    }
                                }

                                found = !alreadyexists;
                            }
                            while (!found);

                            if (found)
                            {
                                string hexCard = u.HexCard;
                                // The card is removed and registered again with the new WorkID;
                                // the cached id changes only when registration returns 0 and
                                // pEditValue is 0, otherwise it stays 0.
                                CV.CVRemoveUserInfo(0, ref hexCard, out ret); /* Rimuovi la scheda e tutte le corrispondenti informazioni */
                                if (ret == 0)
                                {
                                    CVIOACCESS_COM.CTUSERINFO_VP objUser = new CVIOACCESS_COM.CTUSERINFO_VP();
                                    objUser.WorkID = user_id.ToString();
                                    // The do-while prepends at least one zero, so id 3 becomes
                                    // "000003".
                                    do
                                    {
                                        objUser.WorkID = "0" + objUser.WorkID;
                                    }
                                    while (objUser.WorkID.Length < 6);
                                    objUser.CardID = u.HexCard;
                                    objUser.Password = u.HexPwd;
                                    objUser.SegmentID = (sbyte)u.GroupID;
                                    objUser.PersonalInfo = "";
                                    sbyte pEditValue = 0;
                                    CV.CVMulti_UserRegistry(0, (sbyte)1, ref pEditValue, ref objUser, out ret); /* Immettere le informazioni utente un'altra volta */
                                    if (ret == 0 && pEditValue == 0)
                                        u.UserID = user_id;
                                }
                            }
                        }
                    }
                }

                // Converts the cache to the caller's type; every user comes back as non-admin with
                // the segment as time-zone group.
                List<CTS_User> temp_array = new List<CTS_User>();
                foreach (var user in CVUserList)
                {
                    temp_array.Add(new CTS_User()
                    {
                        idUser = user.UserID,
                        Username = user.UserName,
                        Pwd = user.Pwd,
                        Card = user.Card,
                        tzGroup = user.GroupID,
                        isAdmin = false
                    });
                }

                // Reports the number of users read in full, not the number returned.
                EReportStatus(DeviceStatusReport.Completed, CountNum);
                return temp_array;
            }
            catch (Exception ex)
            {
                EReportStatus(DeviceStatusReport.Error, ex.Message);
                Console.WriteLine("EX popola_array_utenti_device(CV): " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Registers each user on the device, first removing any existing entry with the same id. A
        /// user gets uncompatible when another user already holds the same card, and incomplete
        /// when they have neither card nor password.
        /// </summary>
        public dev_userCmd_result SetUsers(List<CTS_User> users, ref bool StopCommand)
        {
            int secsuccess = 0;
            int secupdated = 0;
            int secincomplete = 0;
            dev_userCmd_result res = new dev_userCmd_result(Edevice_command.SetUsers, users);

            try
            {
                // Loads the cache from the device on first use so existing entries can be matched
                // by id.
                if (CVUserList == null)
                {
                    GetUsers(ref StopCommand);
                }

                EReportStatus(DeviceStatusReport.SetUsersStart, users.Count);
                foreach (var usr in users)
                {
                    if (StopCommand) break;

                    EReportStatus(DeviceStatusReport.SetUsersStep, usr.idUser);
                    // Group 1 and groups above 15 are written as 0; any other value is passed
                    // through as the segment.
                    int grp = usr.tzGroup; 
                    if (usr.tzGroup == 1) // market unused
                        grp = 0;
                    else if (usr.tzGroup > 15) // M3-15 -> >15, out of range
                        grp = 0;

                    if (usr.Card.Length > 0 || usr.Pwd.Length > 0)
                    {
                        int pos = -1;
                        bool nothingtodone = false;
                        if (CVUserList.Count > 0)
                        {
                            // pos is the cached entry with the same user id, or -1 for a new user.
                            for (int j = 0; j <= CVUserList.Count - 1; j++)
                            {
                                if (CVUserList[j].UserID == usr.idUser)
                                {
                                    pos = j;
                                    break;
                                }
                            }

                            if (usr.Card.Length > 0)
                            {
                                // A card held by a different cached user blocks the upload.
                                for (int j = 0; j <= CVUserList.Count - 1; j++)
                                {
                                    if (CVUserList[j].Card == usr.Card && j != pos)
                                    {
                                        nothingtodone = true;
                                        break;
                                    }
                                }
                            }

                        }


                        if (!nothingtodone)
                        {
                            int rrr = 0;
                            // rrr stays 0 when there is nothing to remove, so new users go
                            // straight to registration; a failed removal skips this user with no
                            // result set.
                            if (pos > -1)
                            {
                                CV.CVRemoveUserInfo(0, ref CVUserList[pos].HexCard, out rrr); // Remove a card and all corresponding information
                            }

                            if (rrr == 0)
                            {
                                string hc = usr.Card;
                                string hp = usr.Pwd;
                                /******* CUSTOM  ********/
                                short type;
                                // Card and password: card sent in hex (type 2). Card only: hex
                                // card with "FFFFFF" as password (type 0). Password only: the
                                // password itself is sent as the card id, with "FFFFFF" as
                                // password (type 1).
                                if (hc.Length > 0 && hp.Length > 0)
                                {
                                    hc = ((long)hc.ToDecimal()).ToString("X");
                                    type = 2;
                                }
                                else if (hc.Length > 0 && hp.Length == 0)
                                {
                                    hc = ((long)hc.ToDecimal()).ToString("X");
                                    hp = "FFFFFF";
                                    type = 0;
                                }
                                else
                                {
                                    hc = hp;
                                    hp = "FFFFFF";
                                    type = 1;
                                }

                                // Password-as-card ids are right-padded so GetUsers can spot them
                                // by "00" at characters 6–7: "1234" becomes "12340000". Hex cards
                                // are left-padded: card 255 gives "FF", then "000000FF".
                                if (hc.Length < 8)
                                {
                                    if (type == 1)
                                        hc = hc.PadRight(8, '0');
                                    else
                                        hc = hc.PadLeft(8, '0');
                                }
                                // Passwords are right-padded to six characters, so "456" is sent
                                // as "456000"; GetUsers strips the zeros again.
                                hp = hp.PadRight(6, '0');

                                CVIOACCESS_COM.CTUSERINFO_VP objUser = new CVIOACCESS_COM.CTUSERINFO_VP(); // Set user information
                                // WorkID is the user id padded to six digits, so GetUsers reads it
                                // back as numeric.
                                objUser.WorkID = usr.idUser.ToString().PadLeft(6, '0');
                                objUser.CardID = hc;
                                objUser.Password = hp;
                                objUser.SegmentID = (sbyte)grp;
                                objUser.PersonalInfo = usr.Username;
                                sbyte pEditValue = 0;
                                // Only a result of 0 updates the cache and counts as success; a
                                // failure here sets no result for this user.
                                CV.CVMulti_UserRegistry(0, (sbyte)1, ref pEditValue, ref objUser, out rrr); // Register user informations in a time 
                                if (rrr == 0)
                                {
                                    res.SetSuccess(usr);
                                    EReportStatus(DeviceStatusReport.SetUsersUpdate, usr.idUser);
                                    if (pos == -1) // nuovo utente
                                    {
                                        CVUserList.Add(new CVUser()
                                        {
                                            UserID = usr.idUser,
                                            UserName = usr.Username,
                                            GroupID = usr.tzGroup,
                                            Pwd = usr.Pwd,
                                            Card = usr.Card,
                                            HexCard = hc,
                                            HexPwd = hp
                                        });
                                        secsuccess++;
                                    }
                                    else
                                    {
                                        CVUser user = CVUserList[pos];
                                        user.UserID = usr.idUser;
                                        user.UserName = usr.Username;
                                        // The cache keeps the requested group, not the value
                                        // adjusted to 0 that was sent to the device.
                                        user.GroupID = usr.tzGroup;
                                        user.Pwd = usr.Pwd;
                                        user.Card = usr.Card;
                                        user.HexCard = hc;
                                        user.HexPwd = hp;
                                        secupdated++;
                                    }
                                }
                            }
                        }
                        else
                        {
                            secincomplete++;
                            res.SetValue(usr, e_device_cmd_result.uncompatible);
                        }
                    }
                    else
                    {
                        secincomplete++;
                        res.SetValue(usr, e_device_cmd_result.incomplete);
                    }
                }

                // Completed or Canceling carries the number of users reported as successful.
                if (!StopCommand)
                    EReportStatus(DeviceStatusReport.Completed, res.CountSuccess);
                else
                    EReportStatus(DeviceStatusReport.Canceling, res.CountSuccess);

                Console.WriteLine("CV->Upload: upload terminated");
            }
            catch (Exception ex)
            {
                Console.WriteLine("[Ex]CV->Upload: " + ex.Message);
                EReportStatus(DeviceStatusReport.Error, ex.Message);
            }

            return res;
        }

        /// <summary>
        /// Removes each listed user's card by looking the user up in CVUserList, so GetUsers or
        /// SetUsers must have filled the cache first; otherwise the lookup throws and the run ends
        /// in Error. Users with neither card nor password, or not in the cache, get no result.
        /// </summary>
        public dev_userCmd_result DelUsers(List<CTS_User> users, ref bool StopCommand)
        {
            EReportStatus(DeviceStatusReport.DelUsersStart, users.Count);
            dev_userCmd_result res = new dev_userCmd_result(Edevice_command.DelUsers, users);

            try
            {
                foreach (var usr in users)
                {
                    EReportStatus(DeviceStatusReport.DelUsersStep, usr.idUser);
                    CVUser user = CVUserList.FirstOrDefault(x => x.UserID == usr.idUser);

                    string strCARDID = usr.Card, strPWD = usr.Pwd;

                    if (strCARDID.Length > 0 || strPWD.Length > 0)
                    {
                        // Removal is by the raw hex card stored in the cache, not by the card
                        // number passed in.
                        if (user != null && user.HexCard.Length > 0)
                        {
                            string hexCard = user.HexCard;
                            CV.CVRemoveUserInfo(0, ref hexCard, out ret);
                            if (ret == 0)
                            {
                                res.SetSuccess(usr);
                            }
                            else res.SetFailed(usr);

                            EReportStatus(DeviceStatusReport.DelUsersUpdate, usr.idUser);
                        }
                    }
                }

                EReportStatus(DeviceStatusReport.Completed, res.CountSuccess);
                Console.WriteLine("CV->Delete: upload completed");
            }
            catch (Exception ex)
            {
                Console.WriteLine("[Ex]CV->Delete: " + ex.Message);
                EReportStatus(DeviceStatusReport.Error, ex.Message);
            }

            return res;
        }

        /// <summary>
        /// Cache entry holding both the decoded values (decimal card, trimmed password) and the raw
        /// hex forms needed to remove or re-register the entry.
        /// </summary>
        public class CVUser
        {
            public int UserID { get; set; }
            public string UserName;
            public int GroupID;
            public string Pwd;
            public string Card;
            public string HexCard;
            public string HexPwd;
        }
    

        /// <summary>
        /// The card controller has no door command.
        /// </summary>
        public bool OpenDoor()
        {
            throw new NotSupportedException();
        }

        // Card controller: no biometric templates.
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
