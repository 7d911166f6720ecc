/*
 * Wraps one time-clock device of the AV families behind IA_Device, sending every command through
 * an IAVInterop object that is picked lazily by device type from two shared instances. Connect
 * registers the device over LAN, USB or serial and can set its clock. The other methods pass the
 * device serial as the device number to read counts, firmware and serial, download clocking
 * records into TS_Record items, list, upload and delete persons, clear records and open the lock.
 * Progress and outcome are raised through EReportStatus. The busy flags toggled by the resource
 * methods are shared by every device of the same family.
 */
using CModule;
using System;
using ToolKit;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Net;
using System.Text;
using System.Windows.Forms;
using telvetix;
using static CModule.Devices.devices_shared;

namespace CModule.Devices
{
    /// <summary>
    /// Biometric transfer is not available here: the four biometric members only throw
    /// NotSupportedException.
    /// </summary>
    public class AVOld_Device : TS_Device, IA_Device, IAreaTreeObject
    {
        /// <summary>
        /// Status code shared by Connect, SyncClock and DelUsers, where 1 means success. Connect
        /// relies on SyncClock writing this same field, while GetUsers uses a local of the same
        /// name instead.
        /// </summary>
        int ret;
        public IAVInterop AV
        {
            get
            {
                // Resolved on first read: types in devList_AV_old get the shared AV_old instance
                // and types in devList_AV_new get AV_New. A type in neither list leaves the field
                // null, and the lists are checked again on the next read.
                if (_AV == null)
                {
                    if (devList_AV_old.Contains(devType))
                        _AV = devices_shared.AV_old;
                    else if (devList_AV_new.Contains(devType))
                        _AV = devices_shared.AV_New;
                }
                return _AV;
            }
            set
            {
                // An assigned interop replaces the lazy choice, and the type lists are no longer
                // consulted while the field is non-null.
                _AV = value;
            }
        }
        private IAVInterop _AV;

        public AVOld_Device()
        {
            //Contructor
        }
        /// <summary>
        /// All device fields (type, address, port, serial, connection mode) come from the base
        /// constructor reading the data row.
        /// </summary>
        public AVOld_Device(DataRow dr) : base(dr) { }

        public bool Connect(bool ForceSyncClock = true, bool ping_device = true, int max_latency = 750)
        {
            // Reset to 0 so that a LAN connect whose ping check fails ends with ret 0, not -1, and
            // therefore goes through Disconnect(ConnFailed) below.
            ret = 0;
            bool Result = false;
            EReportStatus(DeviceStatusReport.Connecting);
            try
            {
                switch (connType)
                {
                    case ts_connection_mode.lan:
                        // With ping_device false the port check is skipped and registration is
                        // attempted at once; otherwise CheckNetPort must answer within max_latency
                        // milliseconds.
                        if (ping_device == false || CheckNetPort(max_latency))
                        {
                            bool ok = true;
                            try
                            { //2019 01 03: supporto solo a indirizzi IPv4 per AVBIO
                                // A host name is resolved to its first DNS address and written
                                // back into addr, so later connects reuse the address. A
                                // resolution error sets ret to -1, which skips registration and
                                // the Disconnect call at the end.
                                if (Uri.CheckHostName(addr) == UriHostNameType.Dns)
                                {
                                    addr = Dns.GetHostEntry(addr).AddressList[0].ToString();
                                }
                            }
                            catch (Exception eDNS)
                            {
                                ok = false;
                                tsglobal.WriteLog("Ex[Connect_AVOld] " + eDNS.Message, false);
                                ret = -1;
                            }
                            if (ok)
                            {
                                // The serial is converted to an integer and used as the device
                                // number for registration, just as every later interop call does.
                                ret = AV.CKT_RegisterNetWithPort(Serial.ToInt(), Port, addr);
                            }
                        }
                        break;
                    case ts_connection_mode.usb_cable:
                        ret = AV.CKT_RegisterUSB(0, 0);
                        break;
                    case ts_connection_mode.rs232:
                        ret = AV.CKT_RegisterSno(0, COM_port);
                        break;
                    default:
                        ret = -1; //Invalid connection type
                        break;
                }
                if (ret == 1)
                {
                    // SyncClock writes the shared ret field, so a failed date or time set turns
                    // ret away from 1 and the next check then makes Connect return false even
                    // though registration succeeded.
                    if (ForceSyncClock)
                        SyncClock();
                }
                if (ret == 1)
                    Result = true;
            }
            catch (Exception ex)
            {
                EReportStatus(DeviceStatusReport.Error, ex.Message);
                tsglobal.WriteLog("Ex[Connect_AVOld]:" + ex.Message, true);
                Result = false;
            }
            // ret of -1 (DNS failure or unknown connection type) skips Disconnect and raises
            // ConnFailed directly; Connected is raised only when Result is true.
            if (Result == false && ret != -1)
            {
                Console.WriteLine($"Connect_AVOld: [{(connType == ts_connection_mode.lan ? addr.ToString() : "USB/RS")}] connessione fallita");
                Disconnect(DeviceStatusReport.ConnFailed);
            }
            else if (Result == false)
                EReportStatus(DeviceStatusReport.ConnFailed);
            else
                EReportStatus(DeviceStatusReport.Connected);
            return Result;
        }

        public void Disconnect(DeviceStatusReport EventToRaise = DeviceStatusReport.Disconnected)
        {
            try
            {
                // Both calls run in order inside one try. If either throws, the exception is
                // swallowed and no status event is raised.
                AV.CKT_UnregisterSnoNet(0);
                AV.CKT_Disconnect();
                // Passing DeviceStatusReport.none disconnects silently with no event.
                if (EventToRaise != DeviceStatusReport.none)
                    EReportStatus(EventToRaise);
            }
            catch
            {
                //Device già disconesso o controllo non utilizzato in modalità esclusiva, ignorata eccezione
            }
        }

        /// <summary>
        /// The busy flags live in devices_shared, one per interop family. A device type outside
        /// devList_AV_old checks and sets the new-family flag, even if it is also absent from
        /// devList_AV_new.
        /// </summary>
        public bool IsResourceFree()
        {
            if (devList_AV_old.Contains(devType))
                return !occupato_AV_old;
            else
                return !occupato_AV;
        }
        public void OccupyResource()
        {
            if (devList_AV_old.Contains(devType))
            {
                Console.WriteLine($"{devName}[{devNum}]: occupato_AV_old = TRUE");
                occupato_AV_old = true;
            }
            else
            {
                Console.WriteLine($"{devName}[{devNum}]: occupato_AV = TRUE");
                occupato_AV = true;
            }
        }
        public void FreeResource()
        {
            if (devList_AV_old.Contains(devType))
            {
                Console.WriteLine($"{devName}[{devNum}]: occupato_AV_old = FALSE");
                occupato_AV_old = false;
            }
            else
            {
                Console.WriteLine($"{devName}[{devNum}]: occupato_AV = FALSE");
                occupato_AV = false;
            }
        }

        public bool GetRecordsCount()
        {
            if (info == null)
                info = new TS_Device_info(devType);
            // Users, fingerprints and records are written by reference straight into the info
            // fields. Only a return of 1 counts as success.
            return AV.CKT_GetCounts(Serial.ToInt(), ref info.iUsers, ref info.iFP, ref info.iRec) == 1;
        }
        public bool GetInfo()
        {
            bool Error = false;
            // info is always rebuilt here, so counts from an earlier GetRecordsCount are replaced
            // by the call just below, whose result is ignored.
            info = new TS_Device_info(devType);
            try
            {
                GetRecordsCount();
                CKT_AV.DEVICEINFO DevInfo = new CKT_AV.DEVICEINFO();
                byte[] machine_number;
                if (AV.CKT_GetDeviceInfoEx(Serial.ToInt(), ref DevInfo) == 1)
                {
                    // Each 32-bit version is printed as 8 hex digits and read back one byte pair
                    // at a time from the last pair to the first, with each byte becoming one
                    // character. For example, 0x00313233 gives "00313233", then pairs 33, 32, 31,
                    // 00, so the characters '3', '2', '1' and a NUL are appended.
                    string StrFirmware = String.Format("{0:x8}", DevInfo.MajorVersion).ToUpper();
                    string hex;
                    for (int i = 4; i >= 1; i--)
                    {
                        int j = 2 * (i - 1);
                        hex = "0x" + StrFirmware.Substring(j, 2);
                        info.strFW = info.strFW + Convert.ToChar(Convert.ToByte(hex, 16)).ToString();
                    }
                    StrFirmware = String.Format("{0:x8}", DevInfo.MinorVersion).ToUpper();
                    for (int i = 4; i >= 1; i--)
                    {
                        int j = 2 * (i - 1);
                        hex = "0x" + StrFirmware.Substring(j, 2);
                        info.strFW = info.strFW + Convert.ToChar(Convert.ToByte(hex, 16)).ToString();
                    }
                }
                else
                {
                    Console.WriteLine("GetInfoEx failed");
                }
                // The machine number is a fixed 16-byte buffer, and each byte is appended as one
                // character; the finally block trims only whitespace from the result.
                machine_number = new byte[16];
                if (AV.CKT_GetMachineNumber(Serial.ToInt(), machine_number) == 1)
                {
                    for (int i = 0; i <= 15; i++)
                    {
                        info.strserial = info.strserial + ((char)machine_number[i]).ToString();
                    }
                }
                else
                {
                    Console.WriteLine("GetSN failed");
                }
            }
            catch
            {
                Error = true;
            }
            finally
            {
                // Any exception in the try leaves info null and makes GetInfo return false. On
                // success, the model name is replaced below by a fixed name chosen from devType.
                if (Error)
                    info = null;
                else
                {
                    info.strVendor = info.strVendor.Trim();
                    info.strmodello = info.strmodello.Trim();
                    info.StrUtenti = info.iUsers.ToString();
                    info.strserial = info.strserial.Trim();
                    switch (devType)
                    {
                        case ts_devices.i910:
                            info.strmodello = "i910";
                            break;
                        case ts_devices.i955:
                            info.strmodello = "i955";
                            break;
                        case ts_devices.M6:
                            info.strmodello = "M6";
                            break;
                        case ts_devices.M3P:
                            info.strmodello = "M3-PRO";
                            break;
                        case ts_devices.M6P:
                            info.strmodello = "M6-PRO";
                            break;
                        case ts_devices.M4P:
                            info.strmodello = "M4-PRO";
                            break;
                        default:
                            info.strmodello = "compatible device";
                            break;
                    }
                }
            }
            return !Error;
        }

        public List<TS_Record> GetRecords(string download_id = "", bool isBackground = false)
        {
            // Record count at or above which a background download clears the device memory, as
            // checked after the loop.
            int auto_delete_threshold = tsglobal.Iapp.shortcut_smartsync_clearafter;
            List<TS_Record> Result = new List<TS_Record>();
            // Filled by DownloadRecords with the number of records it fetched. realRecords counts
            // the records this loop processed, including ones that are skipped.
            int antiLoop = 0;
            int realRecords = 0;
            // The background worker is picked by the concrete interop type, matching the busy
            // flags used for each family. Only a background download reports to it: a worker
            // that has completed refuses progress.
            BGW_controller bgController = new BGW_controller(!isBackground ? null : AV is CKT_AV_New ? tsglobal.bgDownload_AV : tsglobal.bgDownload_AV_old);
            try
            {
                // The wait cursor is set only for foreground calls, but the finally block resets
                // it in every case.
                if (!isBackground)
                    Cursor.Current = Cursors.WaitCursor;
                List<CKT_AV.CLOCKINGRECORD> buffer = new List<CKT_AV.CLOCKINGRECORD>();
                Console.WriteLine("Scarico da " + devicename_for_log + " in corso...");
                // On success buffer holds the raw records. On failure Result becomes null, and the
                // later wipe test still runs with whatever antiLoop holds.
                if (AV_CommonMethods.DownloadRecords(ref bgController, idDevice, AV, ref buffer, ref antiLoop, Serial.ToInt()))
                {
                    EReportStatus(DeviceStatusReport.GetRecordsStart, buffer.Count);
                    if (buffer.Count > 0)
                    {
                        foreach (CKT_AV.CLOCKINGRECORD record in buffer)
                        {
                            // Checked before each record, so a stop keeps the records converted so
                            // far and leaves realRecords below antiLoop, which blocks the wipe.
                            if (tsglobal.STOP_ALL || bgController.CancellationPending)
                            {
                                EReportStatus(DeviceStatusReport.Canceling);
                                break;
                            }
                            bool skip_record = false;
                            TS_Record CurrItem = new TS_Record()
                            {
                                idUser = record.PersonID,
                                logTime = DateTime.Parse(
                                    tsglobal.Pulisci(
                                        Encoding.Default.GetString(record.Time)
                                        )
                                    ),
                                logCode = record.WorkType,
                                logMode = record.BackupCode
                            };
                            CurrItem.SetWorkcode(this);
                            // Stat drives the direction only for types that fall to the default
                            // branch. For example, Stat 129 gives Exit and Stat 5 gives OpenDoor,
                            // while M6, M3P, M6P and M4P always give OpenDoor.
                            int idir = record.Stat;
                            ts_directions direction = ts_directions.OpenDoor;
                            switch (devType)
                            {
                                case ts_devices.M6:
                                case ts_devices.M3P:
                                case ts_devices.M6P:
                                    direction = ts_directions.OpenDoor;
                                    break;
                                case ts_devices.M4P:
                                    direction = ts_directions.OpenDoor;
                                    if (record.Stat == 0) skip_record = true; // Nessun senso usare il record Stat=0 di questo device
                                    break;
                                default:
                                    switch (idir)
                                    {
                                        case 0:
                                        case 128:
                                            direction = ts_directions.Entrance;
                                            break;
                                        case 1:
                                        case 129:
                                            direction = ts_directions.Exit;
                                            break;
                                        default:
                                            direction = ts_directions.OpenDoor;
                                            break;
                                    }
                                    break;
                            }
                            CurrItem.SetDirection(direction, this);

                            // Codes found in AV_logMode are mapped to their enum value; any other
                            // code keeps the raw device value.
                            if (devices_shared.AV_logMode.ContainsKey(CurrItem.logMode))
                                CurrItem.logMode = (int)devices_shared.AV_logMode[CurrItem.logMode];
                            CurrItem.deviceNum = this.devNum;
                            // Records with a user id of 0 or less, and skipped M4P records, are
                            // dropped but still counted in realRecords.
                            if (CurrItem.idUser > 0 && skip_record == false)
                                Result.Add(CurrItem.Clone());
                            realRecords++;
                            EReportStatus(DeviceStatusReport.GetRecordsStep);
                        }
                    }
                }
                else
                {
                    Console.WriteLine("AV->GetRecords: scarico fallito!");
                    Result = null;
                }
                // The wipe needs a background run that was not cancelled, every fetched record
                // processed, and the count at or above the threshold. With a threshold of 500, a
                // full pass over 600 records clears the device, while a pass stopped at 300 does
                // not.
                if (!bgController.CancellationPending && isBackground && antiLoop == realRecords && antiLoop >= auto_delete_threshold)
                {
                    if (tsglobal.Iapp.shortcut_smartsync_logger)
                        Console.WriteLine($"{devicename_for_log}: svuotamento memoria [soglia raggiunta: {antiLoop}/{auto_delete_threshold}]");
                    if (DelRecords() && tsglobal.Iapp.shortcut_smartsync_logger)
                        tsglobal.WriteLog($"{devicename_for_log}: records wiped by SmartSync [threshold reached: {antiLoop}/{auto_delete_threshold}]", false);
                }
                if (!bgController.CancellationPending)
                    EReportStatus(DeviceStatusReport.Completed);
            }
            catch (Exception ex)
            {
                Console.WriteLine($"[Ex]AV->GetRecords: {ex.Message}");
                EReportStatus(DeviceStatusReport.Error);
            }
            finally
            {
                Console.WriteLine($"AV->GetRecords: finito");
                Cursor.Current = Cursors.Default;
            }
            // A cancelled background run returns null even when some records were converted, so
            // the caller gets no partial list.
            if (isBackground && bgController.CancellationPending)
            {
                Result = null;
            }
            return Result;
        }

        public bool SyncClock()
        {
            return SyncClock(DateTime.Now);
        }
        public bool SyncClock(DateTime date_and_time)
        {
            Console.WriteLine($"{devicename_for_log}: sync clock with time {date_and_time.ToString("F")}");
            ret = 0;
            // The date is set first and the time only if that returned 1, so a failed date leaves
            // the device time unchanged. For 2024-03-05 14:07:09 the calls receive (2024, 3, 5)
            // and then (14, 7, 9).
            ret = AV.CKT_SetDeviceDate(
                Serial.ToInt(),
                Convert.ToUInt16(date_and_time.Year),
                Convert.ToByte(date_and_time.Month),
                Convert.ToByte(date_and_time.Day)
                );
            if (ret == 1)
            {
                ret = AV.CKT_SetDeviceTime(
                    Serial.ToInt(),
                    Convert.ToByte(date_and_time.Hour),
                    Convert.ToByte(date_and_time.Minute),
                    Convert.ToByte(date_and_time.Second)
                    );
            }
            return ret == 1;
        }
        public bool DelRecords()
        {
            // Unlike the other calls, any positive return counts as success here.
            return AV.CKT_ClearClockingRecord(
                Serial.ToInt(),
                0,
                0
                ) > 0;
        }

        public List<CTS_User> GetUsers(ref bool Cancel)
        {
            int antiLoop2 = 0;
            int realUsers = 0;
            // info is the field and must have been filled by GetInfo or GetRecordsCount before
            // this call.
            EReportStatus(DeviceStatusReport.GetUsersStart, info.iUsers);
            List<CTS_User> Result = new List<CTS_User>();
            try
            {
                // The local ret hides the field, so listing users does not change the status seen
                // by Connect or SyncClock.
                int ret = 0;
                int pCount = 0;
                int pInteration = 0;
                int curOffset = 0;
                int taskId = 0;
                var person = new CKT_AV.PERSONINFO();
                int curAddress;
                int DevNum = 0;
                // A non-numeric serial falls back to device number 0, unlike the other methods,
                // which convert the serial directly.
                if(Serial.IsNumeric())
                    DevNum = Serial.ToInt();
                else
                    DevNum = 0;
                // Starts a listing task on the device. Only a return of 1 enters the polling loop;
                // any other value returns an empty list with Completed.
                ret = AV.CKT_ListPersonInfoEx(
                    DevNum,
                    ref taskId);

                if (ret == 1)
                {
                    // Each poll returns the number of entries in the current chunk and a native
                    // address for them. A return of 0 stops polling, a return of 1 ends the loop
                    // after that chunk is read, and any other value processes the chunk and polls
                    // again.
                    do
                    {
                        ret = AV.CKT_ListPersonProgress(
                            taskId,
                            ref pCount,
                            ref pInteration,
                            ref curOffset);
                        if (ret == 0)
                            break;
                        if (ret != 0)
                        {
                            // The chunk start is saved because curOffset is moved forward while
                            // the entries are read, and the start address is what gets freed.
                            curAddress = curOffset;
                            for (int i = 0; i <= (pInteration - 1); i++)
                            {
                                try
                                {
                                    if (Cancel)
                                    {
                                        EReportStatus(DeviceStatusReport.Canceling);
                                        break;
                                    }
                                    EReportStatus(DeviceStatusReport.GetUsersStep);
                                    antiLoop2++;
                                    // Each entry is copied from native memory into person, and the
                                    // offset then moves on by the struct size. With a size of 100
                                    // and three entries, the reads are at base, base+100 and
                                    // base+200.
                                    AV.RtlMoveMemory(ref person, curOffset, System.Runtime.InteropServices.Marshal.SizeOf(person));
                                    curOffset += System.Runtime.InteropServices.Marshal.SizeOf(person);
                                    string CurrName = AV_CommonMethods.AV_ClearString(Encoding.Default.GetString(person.Name));
                                    string CurrPwd = AV_CommonMethods.AV_ClearString(Encoding.Default.GetString(person.Password));
                                    string CurrCard = "";
                                    // Card numbers 0 and 0xFFFFFFFF are both treated as no card
                                    // and stored as an empty string.
                                    if (person.CardNo > 0x0 && person.CardNo != Convert.ToUInt32("FFFFFFFF", 16))
                                        CurrCard = person.CardNo.ToString();
                                    int CurrGroup = person.Group;
                                    bool isAdmin = false;
                                    // Any positive Other value marks the user as administrator.
                                    if (person.Other > 0) isAdmin = true;
                                    Result.Add(new CTS_User()
                                    {
                                        idUser = person.PersonID,
                                        Username = CurrName,
                                        Pwd = CurrPwd,
                                        Card = CurrCard,
                                        tzGroup = CurrGroup,
                                        isAdmin = isAdmin,
                                        tmp1 = person.FPMark.ToString()
                                    });
                                    realUsers++;
                                }
                                catch (Exception ex)
                                {
                                    Console.WriteLine("EX CKT_ListPersonProgress (oggetto n." + antiLoop2 + "): " + ex.Message);
                                }
                            }
                            // The chunk is freed once all its entries have been copied; a zero
                            // address is not passed to CKT_FreeMemory.
                            if (curAddress != 0)
                            {
                                AV.CKT_FreeMemory(curAddress);
                            }
                        }
                    } while (ret != 1);
                }
                if (!Cancel)
                    EReportStatus(DeviceStatusReport.Completed, realUsers);
            }
            catch (Exception ex)
            {
                EReportStatus(DeviceStatusReport.Error, ex.Message);
                Console.WriteLine("EX popola_array_utenti_device(AV): " + ex.Message);
                return null;
            }
            return Result;
        }
        public dev_userCmd_result SetUsers(List<CTS_User> users, ref bool StopCommand)
        {
            int curr_id = 0;
            // StopCommand is checked before each user, so a stop leaves the remaining users with
            // neither success nor failure recorded in the result.
            EReportStatus(DeviceStatusReport.SetUsersStart, users.Count);
            dev_userCmd_result response_cmd = new dev_userCmd_result(Edevice_command.SetUsers, users);
            try
            {
                foreach (CTS_User chgUser in users)
                {
                    if (StopCommand) break;
                    EReportStatus(DeviceStatusReport.SetUsersStep, chgUser.idUser);
                    // Only a return of 1 from the upload helper marks the user as succeeded and
                    // raises SetUsersUpdate; every other value marks the user as failed.
                    if (AV_CommonMethods.AV_User_Upload(chgUser, this, AV) == 1)
                    {
                        response_cmd.SetSuccess(chgUser);
                        EReportStatus(DeviceStatusReport.SetUsersUpdate, chgUser.idUser);
                    }
                    else
                    {
                        response_cmd.SetFailed(chgUser);
                    }
                }
                if (!StopCommand)
                    EReportStatus(DeviceStatusReport.Completed, curr_id);
                else
                    EReportStatus(DeviceStatusReport.Canceling, curr_id);
                Console.WriteLine("AV->Upload: upload terminated");
            }
            catch (Exception ex)
            {
                Console.WriteLine("[Ex]AV->Upload: " + ex.Message);
                EReportStatus(DeviceStatusReport.Error, ex.Message);
            }
            return response_cmd;
        }

        public bool OpenDoor()
        {
            return AV.CKT_ForceOpenLock(Serial.ToInt()) == 1;
        }

        public dev_userCmd_result DelUsers(List<CTS_User> users, ref bool StopCommand)
        {
            int curr_id = 0;
            EReportStatus(DeviceStatusReport.DelUsersStart, users.Count);
            dev_userCmd_result response_cmd = new dev_userCmd_result(Edevice_command.DelUsers, users);
            try
            {
                foreach (CTS_User user in users)
                {
                    if (StopCommand) break;
                    curr_id = user.idUser;
                    EReportStatus(DeviceStatusReport.DelUsersStep, user.idUser);
                    // Success is 1 and -1 means the user was not found. A missing user is recorded
                    // as success because the end state, no such user on the device, is the same.
                    ret = AV.CKT_DeletePersonInfo(Serial.ToInt(), user.idUser, 0xFF);
                    switch (ret)
                    {
                        case 1:
                            response_cmd.SetSuccess(user);
                            break;
                        case -1: // Non trovato
                            Console.WriteLine($"AV->DelUsers: Elemento ID {user.idUser} non trovato sul device");
                            response_cmd.SetSuccess(user);
                            break;
                        default:
                            Console.WriteLine($"AV->DelUsers: Elemento ID {user.idUser} errore nel comando di cancellazione");
                            response_cmd.SetFailed(user);
                            break;
                    }
                    // Raised for every processed user, whatever the outcome of the delete.
                    EReportStatus(DeviceStatusReport.DelUsersUpdate, user.idUser);
                }
                if (!StopCommand)
                    EReportStatus(DeviceStatusReport.Completed);
                else
                    EReportStatus(DeviceStatusReport.Canceling);
            }
            catch (Exception ex)
            {
                // An exception ends the loop, and users after the current one stay unmarked in the
                // returned result.
                Console.WriteLine($"[Ex]AV->DelUsers(idUser={curr_id}): {ex.Message}");
                EReportStatus(DeviceStatusReport.Error, ex.Message);
            }
            return response_cmd;
        }

        /// <summary>
        /// Every biometric overload throws NotSupportedException, so callers must not invoke them
        /// for this device class.
        /// </summary>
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
