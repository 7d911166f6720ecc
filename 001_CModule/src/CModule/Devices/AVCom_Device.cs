/*
 * Drives a LAN terminal that logs entrances and exits, holds users and fingerprints and can unlock
 * a door, through the native AVCom API. Almost every operation has two steps: an AVCom.CChex_*
 * call queues a request on the session handle, then AVComReadSocketMessage waits for a reply of
 * one of the listed message types. Connect or ReconnectSilent must run first, because it creates
 * AV_handle and its login reply sets devIdx, which every later request needs. Bulk downloads keep
 * polling until the count from GetDevStatus is reached, the caller cancels, or repeated polls
 * bring nothing new. Progress goes out through EReportStatus.
 */
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.CodeDom;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using telvetix;
using ToolKit;

namespace CModule.Devices
{
    public class AVCom_Device : TS_Device, IA_Device, IAreaTreeObject
    {

        /// <summary>
        /// Session handle from AVCom.CChex_Start. It is static, so every AVCom_Device instance
        /// reads and replaces the same handle. IntPtr.Zero means no session; Disconnect sets it
        /// back to zero.
        /// </summary>
        static IntPtr AV_handle = new IntPtr();

        /// <summary>
        /// Device index from the login reply in _Connect. It stays 0 until a login reply is read,
        /// and AVComReadSocketMessage refuses to wait for replies while it is 0.
        /// </summary>
        private int devIdx = 0;

        /// <summary>
        /// Raw return code of the last AVCom call. Several methods overwrite it, and 1 is treated
        /// as success, so it only describes the most recent call.
        /// </summary>
        public int ret;

        public AVCom_Device() : base() { }
        public AVCom_Device(DataRow dr) : base(dr) { }

        /// <summary>
        /// Restarts an existing session without raising status events or syncing the clock. It does
        /// nothing and returns false when no handle is open. On failure it calls Disconnect with
        /// Undefinded, which stops the new handle without reporting a status.
        /// </summary>
        public  bool ReconnectSilent()
        {
            bool success = false;
            if (AV_handle != IntPtr.Zero)
            {
                Console.WriteLine("AVCOM->RestartConnection");
                // The old session is stopped before a fresh handle is started, so the reconnect
                // always begins on a new native session.
                AVCom.CChex_Stop(AV_handle);
                AV_handle = IntPtr.Zero;
                AV_handle = AVCom.CChex_Start();
                success = this._Connect(false, true);
                if (!success)
                {
                    Console.WriteLine("ClearMessageQueue FAILED");
                    Disconnect(DeviceStatusReport.Undefinded);
                }
            }
            return success;
        }

        /// <summary>
        /// Exposes the shared static session handle to callers that need to make AVCom calls
        /// directly.
        /// </summary>
        public IntPtr AV_memory
        {
            get { return AV_handle; }
        }

        /// <summary>
        /// Performs the actual connection on a handle that is already started. ret ends as 1 on
        /// success, -1 on a DNS failure or a non-LAN connection, and otherwise as the code from
        /// CCHex_ClientConnect. Exceptions are logged and give false. The return value is true only
        /// when ret is 1.
        /// </summary>
        private bool _Connect(bool ForceSyncClock = true, bool ping_device = true, int max_latency = 750)
        {
            try
            {
                ret = 0;
                // Only LAN mode is handled; every other connection type sets ret to -1 and fails.
                if(connType== ts_connection_mode.lan)
                {
                    // With ping_device set, CheckNetPort(max_latency) must pass first, otherwise
                    // ret stays 0 and the method returns false. Passing false skips the check.
                    if(!ping_device || CheckNetPort(max_latency))
                    {
                        bool checkHost = true;
                        //prima di tutto converti il dns in ipaddress
                        try
                        {
                            // A host name is resolved once and the first resolved address
                            // overwrites addr, so later connects use the IP directly. An IP string
                            // is not of type Dns and is left as is.
                            if(System.Uri.CheckHostName(addr)==UriHostNameType.Dns)
                            {
                                addr = System.Net.Dns.GetHostEntry(addr).AddressList[0].ToString();
                            }
                        }
                      
                        catch (Exception ex)
                        {
                            checkHost = false;
                            tsglobal.WriteLog("Ex[connect_av] " + ex.Message, false);
                            ret = -1;
                        }

                        if (checkHost)
                        {
                            byte[] ipaddress = new byte[16];
                            ipaddress = Encoding.Default.GetBytes(addr);
                            // The address goes to the native call as bytes of its text in
                            // Encoding.Default, not as a binary IP.
                            ret = AVCom.CCHex_ClientConnect(AV_handle, ipaddress, Port);
                            if (ret == 1) // success
                            {

                                // info is created here because the login reply's firmware string
                                // is written into it.
                                if (this.info == null) { this.info = new TS_Device_info(this.devType); }

                                AVCom.CCHEX_RET_DEV_LOGIN_STRU Device_login = new AVCom.CCHEX_RET_DEV_LOGIN_STRU();
                                List<AVCom.MsgType> msgs = new List<AVCom.MsgType>() { AVCom.MsgType.CCHEX_RET_DEV_LOGIN_TYPE };
                                // devIdx is still unknown at this point, so the login reply is
                                // awaited with -1 as the device index. If no login reply arrives,
                                // ret stays 1 and the connect still succeeds, but devIdx keeps its
                                // earlier value.
                                if (AVCom.RunAsyncUpdate<AVCom.CCHEX_RET_DEV_LOGIN_STRU>(AV_handle, -1, msgs, out Device_login, 30000))
                                {
                                    Console.WriteLine("Login data read OK");

                                    //parse del device
                                    info.strFW = byte_to_string(Device_login.Version);
                                    // Every later request and reply wait uses this index.
                                    devIdx = Device_login.DevIdx;
                                }
                                else
                                {
                                    Console.WriteLine("Login data read FAIL");
                                }
                            }
                        }
                    }
                   
                }
                else
                {
                    ret = -1;
                }

                // The clock sync runs only after a successful client connect, and it uses devIdx
                // from the login reply.
                if (ret == 1)
                {

                    if (ForceSyncClock) { SyncClock(); }
                }

                if (ret == 1)
                {
                    return true;
                }
           
            }
            catch (Exception ex)
            {
                tsglobal.WriteLog("Ex[connect_AVCom]:" + ex.Message, true);
                return false;
            }

            return false;
        }
        public bool Connect(bool ForceSyncClock = true, bool ping_device = true, int max_latency = 750)
        {
            // Any earlier session is stopped first. Undefinded suppresses the status event for
            // that stop.
            Disconnect(DeviceStatusReport.Undefinded);
            EReportStatus(DeviceStatusReport.Connecting);
            // A new native session is started for each Connect, and its handle replaces the shared
            // static one.
            AV_handle = AVCom.CChex_Start();
            // When the start fails, false is returned without a ConnFailed report; only Connecting
            // has been raised.
            if (AV_handle == IntPtr.Zero)
            {
                Console.WriteLine("AV socket start failed");
                return false;
            }
            // The defaults are to sync the clock, to check the port first, and a latency limit of
            // 750.
            var connected = _Connect(ForceSyncClock, ping_device, max_latency);

            // Any failure, -1 included, stops the session and reports ConnFailed.
            if (!connected)
            {
                Console.WriteLine("Connect_AVCom: [" + (this.connType == ts_connection_mode.lan ? addr.ToString() : "USB/RS") + "] connessione fallita");
                Disconnect(DeviceStatusReport.ConnFailed);
                return connected;
            }
            else
                EReportStatus(DeviceStatusReport.Connected);
            return connected;
        
        }

        /// <summary>
        /// Stops the session and reports EventToRaise unless it is Undefinded. Every exception is
        /// swallowed, so a caller never sees a failure from it.
        /// </summary>
        public void Disconnect(DeviceStatusReport EventToRaise = DeviceStatusReport.Disconnected)
        {
            try
            {
                // The shared handle is cleared before CChex_Stop runs, so it reads as zero even if
                // the stop call throws.
                var oldHandle = AV_handle;
                AV_handle = IntPtr.Zero;
                AVCom.CChex_Stop(oldHandle);

                if (EventToRaise != DeviceStatusReport.Undefinded) { EReportStatus(EventToRaise); }
            }
            catch { }
        }
        /// <summary>
        /// Reports whether the shared occupato_AVCom flag in devices_shared is clear. All AVCom
        /// devices use this one flag.
        /// </summary>
        public bool IsResourceFree()
        {
            return !devices_shared.occupato_AVCom;
        }
        /// <summary>
        /// Sets the shared busy flag. These methods have no locking, so callers must pair
        /// OccupyResource with FreeResource themselves.
        /// </summary>
        public void OccupyResource()
        {
            Console.WriteLine(string.Format("{0}[{1}]: occupato_AVCom = TRUE",this.devName,this.devNum));
            devices_shared.occupato_AVCom = true;
        }
        public void FreeResource()
        {
            Console.WriteLine(string.Format("{0}[{1}]: occupato_AVCom = FALSE", this.devName, this.devNum));
            devices_shared.occupato_AVCom = false;
        }


        /// <summary>
        /// The record count comes from the same status query that GetDevStatus runs; the counts
        /// land in info.iRec and info.iUsers.
        /// </summary>
        public bool GetRecordsCount()
        {
            return GetDevStatus();
        }
        /// <summary>
        /// Fills info from two queries in order: GetDevStatus for the counts, then GetSN for the
        /// serial. If either fails or anything throws, the finally block sets info to null. On
        /// success it trims the vendor and serial strings and copies the user count into StrUtenti.
        /// Returns true only on full success.
        /// </summary>
        public bool GetInfo()
        {
            bool err = false;
            if (this.info == null) { this.info = new TS_Device_info(this.devType); }
            try
            {
                Console.WriteLine("AVCom->GetInfo started");
                if (GetDevStatus())
                {
                    if (GetSN())
                    {
                       
                    }
                    else
                    {
                        err = true;
                    }
                }
                else
                {
                    err = true;
                }
            }
            catch
            {
                err = true;
            }
            finally
            {
                if (err == true)
                    this.info = null;
                else
                {
                    info.strVendor = info.strVendor.Trim();
                    info.StrUtenti = info.iUsers.ToString();
                    info.strserial = info.strserial.Trim();
                }

            }
            return !err;
        }
        /// <summary>
        /// Sends the year, month, day, hour, minute and second of the given value to the device at
        /// devIdx. The call's return is the only check, with no reply awaited, and 1 means success.
        /// </summary>
        public bool SyncClock(DateTime date_and_time)
        {
            Console.WriteLine(this.devicename_for_log + ": sync clock with time " +date_and_time.ToString("F"));
            ret = 0;
            ret=AVCom.CChex_SetTime(AV_handle, devIdx, date_and_time.Year , date_and_time.Month,  date_and_time.Day , date_and_time.Hour , date_and_time.Minute ,date_and_time.Second );
            return ret == 1; //success
        }
        /// <summary>
        /// Uses the PC's local time.
        /// </summary>
        public bool SyncClock()
        {
          return SyncClock(DateTime.Now);
        }

        /// <summary>
        /// Requests the serial number and waits for the GET_SN reply. The serial is written to
        /// info.strserial with NUL padding removed. It returns false if the request is refused or
        /// no reply comes.
        /// </summary>
        public bool GetSN()
        {
            if (info == null)
            {
                info = new TS_Device_info(this.devType);
            }
            bool success = false;
            if (AVCom.CChex_GetSNConfig(AV_handle, devIdx) == 1)
            {
                AVCom.CCHEX_RET_GET_SN_STRU sn = new AVCom.CCHEX_RET_GET_SN_STRU();
                List<AVCom.MsgType> msgs = new List<AVCom.MsgType>() { AVCom.MsgType.CCHEX_RET_GET_SN_TYPE };
             
                if ((AVComReadSocketMessage<AVCom.CCHEX_RET_GET_SN_STRU>(msgs,ref sn)))
                {
                    info.strserial = byte_to_string(sn.sn);
                    success = true;
                }
                else
                {
                    success = false;
                }
            }
            else
            {
                success = false;
            }

            return success;
        }

        /// <summary>
        /// Requests the record and status counts, then waits for either a DEV_STATUS or a
        /// GET_RECORD_INFO_STATUS reply, both read into the DEV_STATUS structure. On success
        /// info.iUsers and info.iRec hold the device's employee and record totals. GetRecords and
        /// GetUsers use these totals as the end point of their download loops.
        /// </summary>
        public bool GetDevStatus()
        {
            if (info == null)
            {
                info = new TS_Device_info(this.devType);
            }
            bool success = false;

            if (AVCom.CChex_GetRecordInfoStatus(AV_handle, devIdx)== ccHexAPIret.Ret_Success)
            {
                AVCom.CCHEX_RET_DEV_STATUS_STRU dev_status = new AVCom.CCHEX_RET_DEV_STATUS_STRU();
                List<AVCom.MsgType> msgs = new List<AVCom.MsgType>() { AVCom.MsgType.CCHEX_RET_DEV_STATUS_TYPE, AVCom.MsgType.CCHEX_RET_GET_RECORD_INFO_STATUS_TYPE };
                if (AVComReadSocketMessage<AVCom.CCHEX_RET_DEV_STATUS_STRU>(msgs, ref dev_status))
                {
                    info.iUsers = (int)dev_status.EmployeeNum;
                    info.iRec = (int)dev_status.TotalRecNum;
                    success = true;
                }
                else
                {
                    success = false;
                }
            }
            else
            {
                success = false;
            }


            return success;
        }


        /// <summary>
        /// Decodes a fixed-length device byte field with Encoding.Default and removes every NUL
        /// character. The padding bytes therefore vanish; for example, a serial field holding "AB"
        /// followed by zeros becomes "AB".
        /// </summary>
        private string byte_to_string(byte[] StringData)
        {
            return Encoding.Default.GetString(StringData).Replace("\0", "");
        }




        /// <summary>
        /// Shared reply wait for every request. It returns false right away while devIdx is 0, that
        /// is, before a login reply has set it. Otherwise AVCom.RunAsyncUpdate waits on the shared
        /// handle for one of the given message types and fills data, with 30000 as its timeout
        /// argument. T can be a single structure or a List of structures, as the bulk download
        /// loops use it.
        /// </summary>
        private bool AVComReadSocketMessage<T>(List<AVCom.MsgType> messages, ref T data)
        {
            if (devIdx == 0)
            {
                return false;
            }

            if (AVCom.RunAsyncUpdate<T>(AV_handle, devIdx, messages, out data, 30000))
            {
                return true;
            }
          
            return false;

        }


        /// <summary>
        /// Downloads the attendance log. It takes the record total from GetDevStatus, starts a full
        /// download, then polls batches until that total is reached, the caller cancels, or polls
        /// stop bringing new records. The raw records are then turned into TS_Record items; records
        /// of type 0 and those with a user id of 0 or less are left out. It returns null on error,
        /// and also when a background run was canceled. After a complete background run at or above
        /// the SmartSync threshold, it wipes the device's log.
        /// </summary>
        public List<TS_Record> GetRecords(string download_id = "", bool isBackground = false)
        {
            // SmartSync threshold: the device log is wiped only when at least this many records
            // came down in a background run.
            var shortcut_smart = tsglobal.Iapp.shortcut_smartsync_clearafter;
            var output_records = new List<TS_Record>();
            bool err = false;
            int cur_records = 0;
            int iNumRec = 0;
            // Cancellation for this download is read from the tsglobal.bgDownload_AVCom background
            // worker, besides the global STOP_ALL flag.
            BGW_controller bgCtrl = new BGW_controller(tsglobal.bgDownload_AVCom);
            try
            {
                var recs_received = new List<AVCom.CCHEX_RET_RECORD_INFO_STRU>();
                Console.WriteLine("Scarico da " + this.devicename_for_log + " in corso...");
                if (GetDevStatus())
                {
                    // With zero records on the device, nothing is requested, err stays false, and
                    // an empty list is returned with Completed reported.
                    if (info.iRec > 0)
                    {
                        EReportStatus(DeviceStatusReport.GetRecordsStart, info.iRec);
                        if (AVCom.CChex_DownloadAllRecords(AV_handle, devIdx)==ccHexAPIret.Ret_Success)
                        {
                            var totalRec = info.iRec;
                            int prevCur_Records = 0;
                            int sameCur_Records = 0;
                            // Stall guard: sameCur_Records counts loop passes in which the count
                            // has not moved. A download that never receives data stops after three
                            // reads. Once data has flowed, four empty reads in a row end the loop,
                            // because the first pass after a good batch does not count.
                            int maxTries = 3;
                            int _timeout_loop = 0;
                            // Passed to tsglobal.LogSpinUntil before each poll after the first,
                            // spacing the reads.
                            int timeout_poller_loop = 300;
                            List<AVCom.MsgType> msgs = new List<AVCom.MsgType>() { AVCom.MsgType.CCHEX_RET_RECORD_INFO_TYPE, AVCom.MsgType.CCHEX_RET_GET_NEW_RECORD_INFO_TYPE };
                            // The loop also ends early, so fewer than totalRec records can be
                            // converted; the count check afterwards only logs the mismatch.
                            while (cur_records < totalRec)
                            {
                                if (tsglobal.STOP_ALL || bgCtrl.CancellationPending)
                                {
                                    EReportStatus(DeviceStatusReport.Canceling);
                                    break;
                                }
                                else
                                {
                                    // The very first pass counts as a pass without progress,
                                    // because both counters start at 0.
                                    if (cur_records == prevCur_Records)
                                    {
                                        sameCur_Records++;
                                        if (sameCur_Records > maxTries)
                                        {
                                            break;
                                        }
                                    }

                                    if (_timeout_loop > 0)
                                    {
                                        tsglobal.LogSpinUntil(timeout_poller_loop, "GetRecords", "AVCom"
                                            , Environment.StackTrace);
                                    }
                                    _timeout_loop += 1;

                                    prevCur_Records = cur_records;

                                    // Each poll reads one batch into a fresh list. The batch is
                                    // added only when it raised the count, so an empty reply adds
                                    // nothing.
                                    var mini_array = new List<AVCom.CCHEX_RET_RECORD_INFO_STRU>();
                                    if (this.AVComReadSocketMessage(msgs, ref mini_array))
                                    {
                                        cur_records += mini_array.Count();
                                        for (int k = 1; k <= cur_records; k++)
                                        {
                                            EReportStatus(DeviceStatusReport.GetRecordsStep);
                                        }


                                        Console.WriteLine($"Loop {_timeout_loop} download progress: {cur_records}");
                                        if (cur_records > prevCur_Records)
                                        {
                                            sameCur_Records = 0;
                                            recs_received.AddRange(mini_array);
                                        }
                                    }
                                }
                            }


                            // For example, "480/500" means the stall guard or a cancel ended the
                            // loop before the total from GetDevStatus was reached.
                            Console.WriteLine($"AVCom records downloaded: {recs_received.Count}/{info.iRec}");
                            if (recs_received.Count > 0)
                            {

                                foreach (var _currec in recs_received)
                                {
                                    if (tsglobal.STOP_ALL || bgCtrl.CancellationPending)
                                    {
                                        EReportStatus(DeviceStatusReport.Canceling);
                                        break;
                                    }
                                    else
                                    {
                                        TS_Record newLog = new TS_Record();
                                        // Records of type 0 are treated as invalid. They are not
                                        // converted and never reach the output, but they still
                                        // count in iNumRec.
                                        var is_invalid_record = (_currec.RecordType == 0x00);
                                        if (!is_invalid_record)
                                        {
                                            newLog.idUser = AVCom.Employee_array_to_int32(_currec.EmployeeId);
                                            // The 4 Date bytes are read by BitConverter.ToUInt32
                                            // and passed through AVCom.swapInt32, giving a number
                                            // of seconds added to the fixed base date in the code.
                                            // For example, a value of 3600 gives one hour after
                                            // that base.
                                            newLog.logTime = new DateTime(2000, 1, 2).AddSeconds(AVCom.swapInt32(BitConverter.ToUInt32(_currec.Date, 0)));
                                            newLog.logMode = _currec.BackId;
                                            //logCode 
                                            byte[] bytes_logcode = new byte[4] { 0, 0, 0, 0 };
                                            // WorkType is copied into the low bytes of a zeroed
                                            // 4-byte buffer, so missing high bytes read as 0. This
                                            // relies on WorkType having at most 4 bytes; for
                                            // example, a WorkType of {5,0,0} gives logCode 5 with
                                            // BitConverter's usual little-endian order.
                                            _currec.WorkType.CopyTo(bytes_logcode, 0);
                                            newLog.logCode = BitConverter.ToInt32(bytes_logcode, 0);
                                            newLog.SetWorkcode(this);
                                            //direzione
                                            var recordType = _currec.RecordType;

                                            // Face and palm models always give OpenDoor. Other
                                            // models map type 0x80 to Entrance, 0x81 to Exit, and
                                            // any other type to OpenDoor.
                                            ts_directions direction = ts_directions.OpenDoor;
                                            switch (devType)
                                            {
                                                case ts_devices.avcom_face:
                                                case ts_devices.avcom_palm:
                                                    {
                                                        direction = ts_directions.OpenDoor;
                                                        break;
                                                    }

                                                default:
                                                    {
                                                        switch (recordType)
                                                        {
                                                            case 0x00:
                                                            case 0x80:
                                                                {
                                                                    direction = ts_directions.Entrance;
                                                                    break;
                                                                }

                                                            case 0x01:
                                                            case 0x81:
                                                                {
                                                                    direction = ts_directions.Exit;
                                                                    break;
                                                                }

                                                            default:
                                                                {
                                                                    direction = ts_directions.OpenDoor;
                                                                    break;
                                                                }
                                                        }

                                                        break;
                                                    }
                                            }


                                            newLog.SetDirection(direction, this);
                                            //verifica
                                            if (devices_shared.AV_logMode.ContainsKey(newLog.logMode))
                                            {
                                                // When devices_shared.AV_logMode has an entry for
                                                // the device's BackId value, the mapped value
                                                // replaces it. Otherwise the raw BackId is kept as
                                                // logMode.
                                                newLog.logMode = (int)devices_shared.AV_logMode[newLog.logMode];
                                            }
                                            newLog.deviceNum = this.devNum;
                                        }

                                        // Only users with a positive id are kept, and each one is
                                        // added as a clone of newLog.
                                        if (newLog.idUser > 0 && !is_invalid_record)
                                            //MEMORY CACHE
                                            output_records.Add(newLog.Clone());
                                        // iNumRec counts every record handled, including skipped
                                        // ones, so it equals cur_records only when the conversion
                                        // loop ran without a cancel.
                                        iNumRec += 1;
                                    }
                                }

                                recs_received = null;
                            }
                        }
                        else
                        {
                            err = true;
                        }
                    }
                }
                else
                {
                    err = true;
                }

                if (!err)
                {
                    // All of these must hold for the wipe: at least one record, a background run,
                    // no cancel, every downloaded record converted, and the count at or above the
                    // SmartSync threshold. For example, with a threshold of 500, a full background
                    // download of 620 records triggers DelRecords; 499 records do not.
                    if (iNumRec > 0 & isBackground && !bgCtrl.CancellationPending && cur_records==iNumRec && cur_records >=shortcut_smart) //meglio azzerare per problemi con svuotamento iniziale
                    {
                        if (tsglobal.Iapp.shortcut_smartsync_logger)
                        {
                            System.Console.WriteLine($@"{devicename_for_log}: svuotamento memoria [soglia raggiunta: {cur_records}/{shortcut_smart}]");
                        }
                        // The log entry is written only when the wipe call succeeds and SmartSync
                        // logging is on.
                        if (DelRecords() && tsglobal.Iapp.shortcut_smartsync_logger)
                        {
                            tsglobal.WriteLog(
                                $@"{devicename_for_log}: records wiped by SmartSync [threshold reached: {cur_records}/{shortcut_smart.ToString()}]"
                                , false);
                        }
                    }
                }
                else
                {
                    System.Console.WriteLine("AVCom->GetRecords: scarico fallito!");
                    EReportStatus(DeviceStatusReport.Error);
                    // Errors give null rather than an empty list, so callers can tell a failed
                    // download from an empty log.
                    output_records = null;

                }
                // Completed is raised only for a run with no error and no cancel. The exception
                // path reports Error, and whatever was converted before the exception is still
                // returned.
                if (!bgCtrl.CancellationPending && !err)
                {
                    EReportStatus(DeviceStatusReport.Completed);
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("[Ex]AVCom->GetRecords: " + ex.Message);
                EReportStatus(DeviceStatusReport.Error);
            }
            finally
            {
                Console.WriteLine("AVCom->GetRecords: finito");
                Cursor.Current = Cursors.Default;
            }
            // For a canceled background run, any partial list is dropped, which stops a partial
            // log from being passed on.
            if (isBackground && bgCtrl.CancellationPending)
            {
                output_records = null;
            }
            return output_records;
        }
        /// <summary>
        /// Sends a log-delete request with del_type and del_count both 0; GetRecords uses it for
        /// the SmartSync wipe. The result comes only from the call's return code, and no reply is
        /// awaited.
        /// </summary>
        public bool DelRecords()
        {
            AVCom.CCHEX_DEL_RECORD_INFO_STRU del = new AVCom.CCHEX_DEL_RECORD_INFO_STRU();
            del.del_type = 0;
            del.del_count = 0;
            return (AVCom.CChex_DeleteRecordInfo(AV_handle, devIdx, ref del) == ccHexAPIret.Ret_Success);

        }


        /// <summary>
        /// Downloads the user list with the same polling and stall rules as GetRecords, driven by
        /// info.iUsers from GetDevStatus. Cancel is read by reference on every pass, so the caller
        /// can set it from elsewhere. Any exception gives an empty list with an Error report. A
        /// failed status read or zero users also gives an empty list and reports Completed.
        /// </summary>
        public List<CTS_User> GetUsers(ref bool Cancel)
        {

            // info.iUsers is read here, before GetDevStatus refreshes it, so the start event
            // carries the count left by an earlier query.
            EReportStatus(DeviceStatusReport.GetUsersStart, info.iUsers);
            List<CTS_User> output_users = new List<CTS_User>();

            int cur_records = 0;
            int iNumRec = 0;
            try
            {
                var recs_received = new List<AVCom.CCHEX_RET_PERSON_INFO_STRU>();

                Console.WriteLine("Lettura utenti da " + this.devicename_for_log + " in corso...");
                if ((GetDevStatus() && info.iUsers > 0))
                {
                    // The user list request must succeed before polling starts; otherwise the list
                    // stays empty.
                    if (AVCom.CChex_ListPersonInfo(AV_handle, devIdx) == ccHexAPIret.Ret_Success)
                    {
                        {
                            int prevCur_Records = 0;
                            int sameCur_Records = 0;
                            int totalRecord = info.iUsers;
                            int maxTries = 3;
                            int _timeout_loop = 0;
                            int timeout_poller_loop = 300;
                            List<AVCom.MsgType> msgs = new List<AVCom.MsgType>() { AVCom.MsgType.CCHEX_RET_GET_ONE_EMPLOYEE_INFO_TYPE, AVCom.MsgType.CCHEX_RET_LIST_PERSON_INFO_TYPE };
                            // The loop ends when the count reaches totalRecord, when Cancel is
                            // set, or after the stall guard's consecutive empty reads.
                            while (cur_records < totalRecord)
                            {
                                if (Cancel)
                                {
                                    EReportStatus(DeviceStatusReport.Canceling);
                                    break;
                                }
                                else
                                {
                                    if (cur_records == prevCur_Records)
                                    {
                                        sameCur_Records++;
                                        if (sameCur_Records > maxTries)
                                        {
                                            break;
                                        }
                                    }


                                    if (_timeout_loop > 0)
                                    {
                                        tsglobal.LogSpinUntil(timeout_poller_loop, "GetUsers", "AVCom"
                                            , Environment.StackTrace);
                                    }
                                    _timeout_loop += 1;
                                    prevCur_Records = cur_records;


                                    var mini_array = new List<AVCom.CCHEX_RET_PERSON_INFO_STRU>();


                                    // Each batch can come back as either a single-employee reply
                                    // or a list reply.
                                    if (this.AVComReadSocketMessage(msgs, ref mini_array))
                                    {
                                        cur_records += mini_array.Count();
                                        for (int k = 1; k <= cur_records; k++)
                                        {
                                            EReportStatus(DeviceStatusReport.GetUsersStep);
                                        }


                                        Console.WriteLine($"Loop {_timeout_loop} download progress: {cur_records}");
                                        if (cur_records > prevCur_Records)
                                        {
                                            sameCur_Records = 0;
                                            recs_received.AddRange(mini_array);
                                        }

                                    }


                                }
                            }

                            Console.WriteLine($"AVCom users readed: {recs_received.Count}/{info.iUsers}");


                            if (recs_received.Count > 0)
                            {
                                foreach (AVCom.CCHEX_RET_PERSON_INFO_STRU person in recs_received)
                                {
                                    if (Cancel)
                                    {
                                        break;
                                    }
                                    else
                                    {
                                        bool cancella_record = false;
                                        // The id and name come from the device's fixed byte fields
                                        // through AVCom helpers.
                                        int id = AVCom.Employee_array_to_int32(person.EmployeeId);
                                        var username = AVCom.byte_to_unicode_string(person.EmployeeName);
                                        var pwd = "";
                                        // 1048575 equals 0xFFFFF, the value SetUser writes for a
                                        // user without a password, so such users get an empty Pwd.
                                        if (person.password != 1048575)
                                        {
                                            pwd = person.password.ToString();
                                        }

                                        string CardID = "";
                                        // For the two (max_card_id, card_id) pairs tested here,
                                        // CardID stays empty. UInt32.MaxValue is also what SetUser
                                        // writes when a user has no card, so that round-trips as
                                        // an empty card.
                                        if (!(person.max_card_id == 6 && person.card_id == 16777215))
                                        {
                                            if (!(person.max_card_id == 10 && person.card_id == UInt32.MaxValue))
                                            {
                                                CardID = person.card_id.ToString();
                                            }
                                        }

                                        int tmgrp = person.GroupId;
                                        // 0xC0 in Special marks an administrator, matching the
                                        // value that SetUser writes for isAdmin.
                                        bool isAdmin = person.Special == 0xC0;


                                        // Users with an id of 0 or less are dropped.
                                        if (id > 0 && !cancella_record)
                                        {
                                            //cachememory
                                            output_users.Add(new CTS_User() { idUser = id, Username = username, Pwd = pwd, Card = CardID, tzGroup = tmgrp, isAdmin = isAdmin });

                                        }

                                        iNumRec += 1;
                                    }
                                }

                                recs_received.Clear();
                            }
                        }
                    }

                }

                if (!Cancel)
                {
                    EReportStatus(DeviceStatusReport.Completed);
                }

            }
            catch (Exception ex)
            {
                EReportStatus(DeviceStatusReport.Error, ex.Message);
                Console.WriteLine("[Ex]AVCom->GetUsers: " + ex.Message);
                output_users = new List<CTS_User>();
            }
            return output_users;
        }

        /// <summary>
        /// Builds a full person structure from the user and uploads it with CChex_ModifyPersonInfo,
        /// then waits for either of the two upload reply types. True means a reply arrived; its
        /// content is not inspected. Returns false without sending anything when the card number
        /// cannot be parsed.
        /// </summary>
        public bool SetUser(CTS_User user)
        {

            AVCom.CCHEX_RET_PERSON_INFO_STRU structName = new AVCom.CCHEX_RET_PERSON_INFO_STRU() { };
            structName.EmployeeId = new byte[5];
            // The id's decimal text is written into the 5-byte EmployeeId field by
            // AVCom.string_to_byte.
            AVCom.string_to_byte(user.idUser.ToString(), structName.EmployeeId, 5);
            // Names longer than 34 characters are cut to 34 and trimmed. After that, every
            // character outside the regex class below is removed.
            var nomeUnicode = (user.Username.Length > 34 ? user.Username.Substring(0, 34).Trim() : user.Username);
            Regex rgxNomeUnicode = new Regex("[^ 1-9a-zA-Z]");
            nomeUnicode = rgxNomeUnicode.Replace(nomeUnicode, "");
            byte[] nomeUnicodeBytes = Encoding.Unicode.GetBytes(nomeUnicode);
            structName.EmployeeName = new byte[64];
            // Each UTF-16 code unit is written with its two bytes swapped, high byte first. For
            // example, "Al" gives Unicode bytes 41 00 6C 00 and is stored as 00 41 00 6C. The
            // 64-byte field holds at most 32 characters; the rest stays zero.
            for (int j = 0; j < 64; j += 2)
            {
                if (j < nomeUnicodeBytes.Length)
                {
                    structName.EmployeeName[j] = nomeUnicodeBytes[j + 1];
                    structName.EmployeeName[j + 1] = nomeUnicodeBytes[j];
                }
                else
                {
                    structName.EmployeeName[j] = 0;
                }
            }
            // Either no password is set, or the password is parsed as a number of at most 6
            // characters.
            structName.max_password = 6;
            // An empty password, or one longer than 6 characters, is stored as 0xFFFFF, the
            // no-password value that GetUsers maps back to "". A password of 1 to 6 characters
            // that is not a number makes int.Parse throw; SetUsers catches that and stops the
            // whole batch.
            if ((user.Pwd.CompareTo("") == 0))
            {
                structName.password = 0xfffff;  //senza pwd : ff ff f
            }
            else
            {
                if (user.Pwd.Length > 6)
                {
                    structName.password = 0xfffff;  //senza pwd : ff ff f
                }
                else
                {
                    structName.password_len = (byte)user.Pwd.Length;
                    // per facilità si scrive in decimale e non in hex
                   structName.password = int.Parse(user.Pwd);
                }
            }

            // A card of "-1" or "" means no card and is stored as UInt32.MaxValue.
            if ((user.Card.CompareTo("-1") == 0) | (user.Card.CompareTo("")==0))
            {
                structName.card_id = UInt32.MaxValue;
            }
            else
            {
                // Any other card text must parse as a uint, otherwise the user is rejected before
                // anything is sent.
                if (!uint.TryParse(user.Card, out structName.card_id) || (structName.card_id.ToString().Length > 10))
                {
                    Console.WriteLine(string.Format("WARNING! User n.{0} has invalid card number for AVCom devices",user.idUser));
                    return false;
                }
            }
            structName.DepartmentId = 0;
            structName.GroupId = Convert.ToByte(user.tzGroup);
            structName.Mode = Convert.ToByte(6);

            structName.Fp_Status = Convert.ToUInt32(0);
            // The admin flag is sent in two places: Special as 0xC0 for admins or 0x40 for others,
            // and Rserved2 as 1 or 0 below.
            structName.Special = user.isAdmin ? (byte)0x00C0 : (byte)0x0040;
            //1是管理员，0表示普通用户‘
            structName.Rserved1 = Convert.ToByte(0);
            structName.Rserved2 = user.isAdmin ? (byte)0x1 : (byte)0x0;

            // The last argument, 1, is the count of person structures passed.
            ret = AVCom.CChex_ModifyPersonInfo(AV_handle, devIdx, ref structName, 1);

            if (ret == 1)
            {
                AVCom.CCHEX_RET_DEL_EMPLOYEE_INFO_STRU sock_loading_structure_info = new AVCom.CCHEX_RET_DEL_EMPLOYEE_INFO_STRU() { };
            
                var messages = new List<AVCom.MsgType>() { AVCom.MsgType.CCHEX_RET_ULEMPLOYEE2_UNICODE_INFO_TYPE
                , AVCom.MsgType.CCHEX_RET_ULEMPLOYEE2_INFO_TYPE };

                return AVComReadSocketMessage<AVCom.CCHEX_RET_DEL_EMPLOYEE_INFO_STRU>(messages, ref sock_loading_structure_info);

            }

            return false;

        }
        /// <summary>
        /// Uploads users one at a time through SetUser, recording each result in a
        /// dev_userCmd_result. StopCommand is checked before each user. An exception ends the loop,
        /// is reported as Error, and the partial result is still returned.
        /// </summary>
        public dev_userCmd_result SetUsers(List<CTS_User> users, ref bool StopCommand)
        {

           
            EReportStatus(DeviceStatusReport.SetUsersStart, users.Count);
            var CS_total_info = new dev_userCmd_result(Edevice_command.SetUsers, users);

            try
            {
                foreach (CTS_User temp in users)
                {
                    if (StopCommand)
                    {
                        break;
                    }
                    else
                    {
                        EReportStatus(DeviceStatusReport.SetUsersStep, temp.idUser);
                        if (SetUser(temp))
                        {
                            // Biometrics are uploaded only when the shortcut_PersonalInfo_use
                            // setting is on. Only the user's bio entries whose bioType appears in
                            // SupportedBioTypes are sent.
                            if (tsglobal.Iapp.shortcut_PersonalInfo_use)
                            { 
                                var biometricInfoSupported = SupportedBioTypes;
                                foreach (bioInfo BioUnit in temp.Bio.Where(b => biometricInfoSupported.Contains(b.bioType)))
                                {
                                    // The biometric upload has no return value, so the user counts
                                    // as a success based on SetUser alone.
                                    SetBiometricData(BioUnit);
                                }
                            }

                            EReportStatus(DeviceStatusReport.SetUsersUpdate, temp.idUser);
                            CS_total_info.SetSuccess(temp);
                            Console.WriteLine($"AVCOM:DEVICE -> Device Reports User:{temp.idUser} has been UPLOADED successfully");
                        }
                        else
                        {
                            CS_total_info.SetFailed(temp);
                            Console.WriteLine($"AVCOM:DEVICE -> Device Reports User:{temp.idUser} has NOT been UPLOADED"   );
                        }
                    }
                }

                 // The final report carries the success count; a stop gives Canceling instead of
                 // Completed.
                 if (!StopCommand)
                {
                   
                    EReportStatus(DeviceStatusReport.Completed, CS_total_info.CountSuccess);
                }
                else
                {
                    
                    EReportStatus(DeviceStatusReport.Canceling, CS_total_info.CountSuccess);
                }

                Console.WriteLine("AVCom->Upload: upload terminated");
            }
            catch (Exception ex)
            {
                Console.WriteLine("[Ex]AVCom->Upload: " + ex.Message);
                EReportStatus(DeviceStatusReport.Error, ex.Message);
            }

            return CS_total_info;
        }
        /// <summary>
        /// Sends the forced-unlock request. The result is the call's return code only.
        /// </summary>
        public bool OpenDoor()
        {
            return AVCom.CCHex_ForcedUnlock(AV_handle, devIdx, IntPtr.Zero) == ccHexAPIret.Ret_Success;
        }
        /// <summary>
        /// Clears the whole user area on the device with one call; no reply is awaited.
        /// </summary>
        public bool DelUsers()
        {
            return AVCom.CChex_InitUserArea(AV_handle, devIdx) == ccHexAPIret.Ret_Success;
        }
        /// <summary>
        /// Deletes the listed users one at a time, using the same request and reply wait as
        /// DeleteSingleUser, and reports each step. When the delete request itself is refused (ret
        /// not 1), that user is recorded as neither success nor failure. This method has no
        /// exception handling of its own.
        /// </summary>
        public dev_userCmd_result DelUsers(List<CTS_User> users, ref bool StopCommand)
        {
            EReportStatus(DeviceStatusReport.DelUsersStart, users.Count);
            var CS_total_info = new dev_userCmd_result(Edevice_command.DelUsers, users);

            // One structure is reused for every user; EmployeeId gets a fresh 5-byte array each
            // time.
            AVCom.CCHEX_DEL_PERSON_INFO_STRU del_structure = new AVCom.CCHEX_DEL_PERSON_INFO_STRU();
            foreach (CTS_User temp in users)
            {
                if (StopCommand)
                {
                    break;
                }
                EReportStatus(DeviceStatusReport.DelUsersStep, temp.idUser);
                del_structure.EmployeeId = new byte[5];
                AVCom.string_to_byte(temp.idUser.ToString(), del_structure.EmployeeId, 5);

                // operation is sent as 0xFF for every delete.
                del_structure.operation = 0xFF;

                ret = AVCom.CChex_DeletePersonInfo(AV_handle, devIdx, ref del_structure);

                if (ret == 1)
                {
                    AVCom.CCHEX_RET_DEL_EMPLOYEE_INFO_STRU sock_loading_structure_info = new AVCom.CCHEX_RET_DEL_EMPLOYEE_INFO_STRU() { };

                    var messages = new List<AVCom.MsgType>() { AVCom.MsgType.CCHEX_RET_DEL_PERSON_INFO_TYPE };

                    if (AVComReadSocketMessage<AVCom.CCHEX_RET_DEL_EMPLOYEE_INFO_STRU>(messages, ref sock_loading_structure_info))
                    {
                        CS_total_info.SetSuccess(temp);
                        EReportStatus(DeviceStatusReport.DelUsersUpdate, temp.idUser);
                        Console.WriteLine($"AVCOM:DEVICE -> Device Reports User:{temp.idUser} has been deleted successfully");
                    }
                    else
                    {
                        CS_total_info.SetFailed(temp);
                        Console.WriteLine($"AVCOM:DEVICE -> Device Reports User:{temp.idUser} has NOT been deleted");
                    }
                }

            }

            if (!StopCommand)
            {
               
                EReportStatus(DeviceStatusReport.Completed, CS_total_info.CountSuccess);
            }
            else
            {
                EReportStatus(DeviceStatusReport.Canceling, CS_total_info.CountSuccess);
            }
            return CS_total_info;
        }

        /// <summary>
        /// Deletes one user by id without raising status events. It returns true only when the
        /// request is accepted and a DEL_PERSON_INFO reply arrives.
        /// </summary>
        public bool DeleteSingleUser(CTS_User u)
        {
            AVCom.CCHEX_DEL_PERSON_INFO_STRU del_structure = new AVCom.CCHEX_DEL_PERSON_INFO_STRU();

            del_structure.EmployeeId = new byte[5];
            AVCom.string_to_byte(u.idUser.ToString(), del_structure.EmployeeId, 5);

            del_structure.operation = 0xFF;

            ret = AVCom.CChex_DeletePersonInfo(AV_handle, devIdx, ref del_structure);

            if (ret == 1)
            {
                AVCom.CCHEX_RET_DEL_EMPLOYEE_INFO_STRU sock_loading_structure_info = new AVCom.CCHEX_RET_DEL_EMPLOYEE_INFO_STRU() { };

                var messages = new List<AVCom.MsgType>() { AVCom.MsgType.CCHEX_RET_DEL_PERSON_INFO_TYPE };

                if (AVComReadSocketMessage<AVCom.CCHEX_RET_DEL_EMPLOYEE_INFO_STRU>(messages, ref sock_loading_structure_info))
                {
                 
                    Console.WriteLine($"AVCOM:DEVICE -> Device Reports User:{u.idUser} has been deleted successfully");
                    return true;
                }
                else
                {
                    Console.WriteLine($"AVCOM:DEVICE -> Device Reports User:{u.idUser} has NOT been deleted");
                    return false;
                }
            }
            return false;
        }
        /// <summary>
        /// Downloads the templates in finger slots 1 and 2 for one user. A slot counts only when
        /// the request is accepted, a reply arrives, its Result is 0, and its EmployeeId text
        /// equals the requested one. A user without templates gives an empty list.
        /// </summary>
        public List<bioInfo> GetBiometricData(int idUser)
        {

            List<bioInfo> output_bio = new List<bioInfo>();

            byte[] Employee_ID = new byte[5];
            AVCom.string_to_byte(idUser.ToString(), Employee_ID, 5);

            for (byte Finger_ID = 1; Finger_ID <= 2; Finger_ID++)
            {
                List<AVCom.MsgType> messages = new List<AVCom.MsgType>() { AVCom.MsgType.CCHEX_RET_DLFINGERPRT_TYPE };
                if (AVCom.CChex_DownloadFingerPrint(AV_handle, devIdx, Employee_ID, Finger_ID)== ccHexAPIret.Ret_Success)
                {
                    AVCom.CCHEX_RET_DLFINGERPRT_STRU fp_loading_structure_info = new AVCom.CCHEX_RET_DLFINGERPRT_STRU() { };
                    if (AVComReadSocketMessage(messages, ref fp_loading_structure_info))
                    {
                        if (fp_loading_structure_info.Result == 0)
                        {
                            string receivedEmployeeId = AVCom.byte_to_string(fp_loading_structure_info.EmployeeId);
                            string requestedEmployeeId = AVCom.byte_to_string(Employee_ID);
                            // This id check makes sure the reply belongs to the requested user
                            // before the template is stored.
                            if (receivedEmployeeId == requestedEmployeeId)
                            {
                                bioInfo temp = new bioInfo();
                                temp.bioIndex = fp_loading_structure_info.FpIdx;
                                temp.bioType = bioType.AVCOM_FP;
                                temp.idUser = idUser;
                                temp.nData1 = (int)fp_loading_structure_info.fp_len;

                                // Only the first fp_len bytes of Data are the template. That
                                // length is kept in nData1, and SetBiometricData uses it to
                                // rebuild the byte array.
                                byte[] rec2 = new byte[temp.nData1];
                                Array.Copy(fp_loading_structure_info.Data, rec2, temp.nData1);
                                // AV_CommonMethods.AV_FP_to_TS_FP fills the remaining fields of
                                // temp from the raw bytes.
                                AV_CommonMethods.AV_FP_to_TS_FP(ref rec2, ref temp);
                                output_bio.Add(temp);

                            }

                        }

                    }

                }



            }
            return output_bio;
        }
        /// <summary>
        /// Reads every user through GetUsers, then fetches the fingerprints of each one.
        /// Cancellation is a local flag that is never set, so this always runs through the whole
        /// list.
        /// </summary>
        public List<bioInfo> GetBiometricData()
        {
            var output = new List<bioInfo>();
            bool canc = false;
            foreach (var usr in GetUsers( ref canc))
            {
                output.AddRange(GetBiometricData(usr.idUser));
            }
            return output;
        }

        /// <summary>
        /// Rebuilds the template bytes from bioInfo.sData1 and uploads them to the slot in
        /// bioIndex. The upload reply is awaited but its result is not checked, and nothing is
        /// returned. An empty sData1 sends nothing.
        /// </summary>
        public void SetBiometricData(bioInfo BioData)
        {
            
            byte[] bytes = new byte[0];
            string temp = "";
            var sub_btemp2 = BioData.sData1;
            if (sub_btemp2.Length > 0)
            {
                for (; ; )
                {
                    // Each character, read through ToInt, is replaced by 9 minus its value. For
                    // example, "744" becomes "255".
                    temp += ((9 - sub_btemp2.Substring(0, 1).ToInt()).ToString());
                    sub_btemp2 = sub_btemp2.Substring(1);
                    if (sub_btemp2.Length <= 0)
                        break;
                }

                int fpLen = BioData.nData1;
                Array.Resize(ref bytes, fpLen);
                // Each segment from SplitInSegmentsOf(3) is parsed as one byte, and nData1 bytes
                // are built. So sData1 needs at least 3 × nData1 digits, and each group must be
                // 255 or less after the swap, or Convert.ToByte throws. For example, "744" becomes
                // "255", which gives byte 255.
                var splitted = temp.SplitInSegmentsOf(3).ToArray();
                for (int i = 0; i < fpLen; i++)
                    bytes[i] = Convert.ToByte(splitted[i]);

                // The user id is written as 5 ASCII bytes, like the other person requests.
                byte[] user_id_ascii = new byte[5];
                AVCom.string_to_byte(BioData.idUser.ToString(), user_id_ascii, 5);

                if (AVCom.CChex_UploadFingerPrint(AV_handle, devIdx, user_id_ascii, (byte)BioData.bioIndex, bytes
                    , BioData.nData1) == ccHexAPIret.Ret_Success)
                {
                    AVCom.CCHEX_RET_DLFINGERPRT_STRU fp_loading_structure_info = new AVCom.CCHEX_RET_DLFINGERPRT_STRU() { };

                    var messages = new List<AVCom.MsgType>() { AVCom.MsgType.CCHEX_RET_ULFINGERPRT_TYPE };

                    AVComReadSocketMessage(messages, ref fp_loading_structure_info);
                }
            }
        }

        public void SetBiometricData(List<bioInfo> BioDataList )
        {
        }



        //longMenu
        public AVCom.CCHEX_GET_PERIOD_TIME_STRU_EXT_INF GetPeriodTime(int period_id)
        {
            // Returns the period structure from the device, or a default structure when the
            // request is refused or no reply arrives. The caller cannot tell those cases apart
            // from a real all-zero period.
            AVCom.CCHEX_GET_PERIOD_TIME_STRU_EXT_INF result = new AVCom.CCHEX_GET_PERIOD_TIME_STRU_EXT_INF();
            List<AVCom.MsgType> messages = new List<AVCom.MsgType>() { AVCom.MsgType.CCHEX_RET_GET_PERIOD_TIME_TYPE };
            if (AVCom.CChex_GetPeriodTime(AV_handle, devIdx, (byte)period_id) == ccHexAPIret.Ret_Success)
            {
                AVComReadSocketMessage<AVCom.CCHEX_GET_PERIOD_TIME_STRU_EXT_INF>(messages, ref result);

            }

            return result;

        }


        /// <summary>
        /// Result is preset to -1, so a refused request or a missing reply both return false. True
        /// requires a reply whose Result is 0.
        /// </summary>
        public bool SetPeriodTime(AVCom.CCHEX_SET_PERIOD_TIME_STRU_EXT_INF period)
        {
            AVCom.CCHEX_RET_COMMON_STRU result = new AVCom.CCHEX_RET_COMMON_STRU();
            result.Result = -1;
            List<AVCom.MsgType> messages = new List<AVCom.MsgType>() { AVCom.MsgType.CCHEX_RET_SET_PERIOD_TIME_TYPE };

            ret = AVCom.CChex_SetPeriodTime(AV_handle, devIdx, ref period);
            if (ret == 1)
            {
                AVComReadSocketMessage<AVCom.CCHEX_RET_COMMON_STRU>(messages, ref result);
            }

            return result.Result == 0;//if result is ok
         
        }

        /// <summary>
        /// Result is preset to -1, so a caller can tell that the request failed or no reply arrived
        /// from a real team reply.
        /// </summary>
        public AVCom.CCHEX_GET_TEAM_INFO_STRU_EXT_INF GetTeam(int team_id)
        {
            AVCom.CCHEX_GET_TEAM_INFO_STRU_EXT_INF result = new AVCom.CCHEX_GET_TEAM_INFO_STRU_EXT_INF();
            result.Result = -1;
            List<AVCom.MsgType> messages = new List<AVCom.MsgType>() { AVCom.MsgType.CCHEX_RET_GET_TEAM_INFO_TYPE };
            ret = AVCom.CChex_GetTeamInfo(AV_handle, devIdx, (byte)team_id);
            if (ret == 1)
            {
                AVComReadSocketMessage<AVCom.CCHEX_GET_TEAM_INFO_STRU_EXT_INF>(messages, ref result);
            }
            return result;
        }


        /// <summary>
        /// Same pattern as SetPeriodTime: true only when a SET_TEAM reply with Result 0 arrives.
        /// </summary>
        public bool SetTeam(AVCom.CCHEX_SET_TEAM_INFO_STRU_EXT_INF team)
        {
            AVCom.CCHEX_RET_COMMON_STRU result = new AVCom.CCHEX_RET_COMMON_STRU();
            result.Result = -1;
            List<AVCom.MsgType> messages = new List<AVCom.MsgType>() { AVCom.MsgType.CCHEX_RET_SET_TEAM_INFO_TYPE };

            ret = AVCom.CChex_SetTeamInfo(AV_handle, devIdx, ref team);
            if (ret == 1)
            {
                AVComReadSocketMessage<AVCom.CCHEX_RET_COMMON_STRU>(messages, ref result);
            }

            return result.Result == 0;
        }
        /// <summary>
        /// Result stays -1 when the request is refused or no reply arrives; prepare_basicCFG can
        /// take this structure as its starting point.
        /// </summary>
        public AVCom.CCHEX_RET_GET_BASIC_CFG_STRU GetBasicCFG()
        {
            AVCom.CCHEX_RET_GET_BASIC_CFG_STRU result = new AVCom.CCHEX_RET_GET_BASIC_CFG_STRU();
            result.Result = -1;
            List<AVCom.MsgType> messages = new List<AVCom.MsgType>() { AVCom.MsgType.CCHEX_RET_GET_BASIC_CFG_TYPE };

            ret = AVCom.CChex_GetBasicConfigInfo(AV_handle, devIdx);
            if (ret == 1)
            {
                AVComReadSocketMessage<AVCom.CCHEX_RET_GET_BASIC_CFG_STRU>(messages, ref result);
            }

            return result;
        }

        /// <summary>
        /// Success comes only from the call's return code; no reply is awaited.
        /// </summary>
        public bool SetBasicCFG(AVCom.CCHEX_SET_BASIC_CFG_INFO_STRU basic_cfg)
        {
            List<AVCom.MsgType> messages = new List<AVCom.MsgType>();
            messages.Add(AVCom.MsgType.CCHEX_RET_GET_BASIC_CFG_TYPE); //strange it has a footer bug-reply
            
            ret = AVCom.CChex_SetBasicConfigInfo(AV_handle, devIdx, ref basic_cfg);
            return ret == 1;
        }

        /// <summary>
        /// Builds a basic-config structure to send. Without a usable current config, each field
        /// gets the fixed default set here, and pwd_len stays 0. With one, its values are copied
        /// over, while reserved stays 5 in both cases.
        /// </summary>
        public AVCom.CCHEX_SET_BASIC_CFG_INFO_STRU prepare_basicCFG(AVCom.CCHEX_RET_GET_BASIC_CFG_STRU? current_basic_cfg = null)
        {
            var basic_cfg = new AVCom.CCHEX_SET_BASIC_CFG_INFO_STRU();

            basic_cfg.delay_for_sleep = 0xFF;
            basic_cfg.volume = 0xFF;
            basic_cfg.language = 0xFF;
            basic_cfg.date_format = 0xFF;
            basic_cfg.time_format = 0xFF;
            basic_cfg.machine_status = 0xFF;
            basic_cfg.modify_language = 0x1;
            basic_cfg.reserved = 0x5;
            basic_cfg.password = 0xFFFFFFFF;

            // A non-null software_version is taken as the sign that a real GET_BASIC_CFG reply
            // filled the structure.
            if (current_basic_cfg.HasValue && current_basic_cfg.Value.Cfg.software_version != null)
            {
                var cfg = current_basic_cfg.Value.Cfg;
                basic_cfg.delay_for_sleep = cfg.delay_for_sleep;
                basic_cfg.volume = cfg.volume;
                basic_cfg.language = cfg.language;
                basic_cfg.date_format = cfg.date_format;
                basic_cfg.time_format = cfg.time_format;
                basic_cfg.machine_status = cfg.machine_status;
                basic_cfg.modify_language = cfg.modify_language;
                basic_cfg.password = cfg.password;
                // pwd_len is the number of decimal digits of the password; for example, 123456
                // gives 6.
                basic_cfg.pwd_len = (byte)cfg.password.ToString().Length;
            }


            return basic_cfg;
        }

        /// <summary>
        /// Returns the config part of the reply, or a default config when the request is refused or
        /// no reply arrives.
        /// </summary>
        public AVCom.CCHEX_GET_BASIC_CFG_INFO2_STRU_EXT_INF GetBasicCFG2()
        {
            AVCom.CCHEX_RET_GET_BASIC_CFG2_STRU_EXT_INF result = new AVCom.CCHEX_RET_GET_BASIC_CFG2_STRU_EXT_INF();
            List<AVCom.MsgType> messages = new List<AVCom.MsgType>() { AVCom.MsgType.CCHEX_RET_GET_BASIC_CFG2_TYPE };

            ret = AVCom.CChex_GetBasicConfigInfo2(AV_handle, devIdx);
            if (ret == 1)
            {
                AVComReadSocketMessage<AVCom.CCHEX_RET_GET_BASIC_CFG2_STRU_EXT_INF>(messages, ref result);
            }

            return result.config;
        }

        /// <summary>
        /// Result is preset to -1, so true requires both an accepted request and a SET_BASIC_CFG2
        /// reply whose Result is 0.
        /// </summary>
        public bool SetBasicCFG2(AVCom.CCHEX_GET_BASIC_CFG_INFO2_STRU_EXT_INF basic_cfg2)
        {
            List<AVCom.MsgType> messages = new List<AVCom.MsgType>() { AVCom.MsgType.CCHEX_RET_SET_BASIC_CFG2_TYPE };

            {
                ret = AVCom.CChex_SetBasicConfigInfo2(AV_handle, devIdx, ref basic_cfg2);
               
                AVCom.CCHEX_RET_COMMON_STRU result = new AVCom.CCHEX_RET_COMMON_STRU();
                result.Result = -1;
                if (ret == 1)
                {
                    AVComReadSocketMessage<AVCom.CCHEX_RET_COMMON_STRU>(messages, ref result);
                }

                return result.Result == 0; 
            }
      
        }

    }
}
