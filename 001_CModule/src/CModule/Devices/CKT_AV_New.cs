/*
 * Exposes device-facing calls behind the IAVInterop interface. Each method forwards its arguments,
 * unchanged and in the same order, to the same-named static member of CKT_AV_New_interop and
 * returns whatever that member returns. No method adds checks, conversions, retries or error
 * handling, so status codes, ref values and exceptions reach the caller exactly as the interop
 * layer produces them. The only instance state is the record behind the clocking property. Every
 * other value, including handles and addresses passed as int or IntPtr, stays with the caller
 * between calls, so any order a session needs is set by the interop layer and the caller, not
 * enforced here.
 */
using System;
using System.Net.Sockets;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace CModule.Devices
{
    /// <summary>
    /// Implements IAVInterop so callers can hold it through the interface; every method below is a
    /// one-line forward.
    /// </summary>
    public class CKT_AV_New : IAVInterop
    {
        /// <summary>
        /// Backing field for clocking; it starts as default(CKT_AV.CLOCKINGRECORD) and changes only
        /// through the property setter.
        /// </summary>
        private CKT_AV.CLOCKINGRECORD _clocking;

        /// <summary>
        /// Plain get and set with no validation or locking, so the next read returns whatever a
        /// caller last assigned, and all users of one instance share that value.
        /// </summary>
        public CKT_AV.CLOCKINGRECORD clocking
        {
            get { return _clocking; }
            set { _clocking = value; }
        }

        /// <summary>
        /// The five RtlMoveMemory overloads differ only in destination type, and the compiler picks
        /// one from the argument. Each forwards Source as a plain int and Length without comparing
        /// it to the size of the destination.
        /// </summary>
        public bool RtlMoveMemory(ref CKT_AV.CLOCKINGRECORD Destination, int Source, int Length)
        {
            return CKT_AV_New_interop.RtlMoveMemory(ref Destination, Source, Length);
        }

        public bool RtlMoveMemory(ref CKT_AV.PERSONINFO Destination, int Source, int Length)
        {
            return CKT_AV_New_interop.RtlMoveMemory(ref Destination, Source, Length);
        }

        public bool RtlMoveMemory(ref CKT_AV.PERSONINFOEX Destination, int Source, int Length)
        {
            return CKT_AV_New_interop.RtlMoveMemory(ref Destination, Source, Length);
        }

        public bool RtlMoveMemory(ref int Destination, int Source, int Length)
        {
            return CKT_AV_New_interop.RtlMoveMemory(ref Destination, Source, Length);
        }

        /// <summary>
        /// Unlike the other overloads, the destination is a byte array passed without ref, so the
        /// interop member receives the caller's array object itself; a null or short array is not
        /// caught here.
        /// </summary>
        public bool RtlMoveMemory(byte[] Destination, int Source, int Length)
        {
            return CKT_AV_New_interop.RtlMoveMemory(Destination, Source, Length);
        }

        /// <summary>
        /// Returns nothing; the result is available only through the ref SYSTEMTIME argument, which
        /// the caller reads after the call.
        /// </summary>
        public void GetLocalTime(ref CKT_AV.SYSTEMTIME lpSystemTime)
        {
            CKT_AV_New_interop.GetLocalTime(ref lpSystemTime);
        }

        public int CKT_AddMessage(int Sno, ref CKT_AV.CKT_MessageInfo msg)
        {
            return CKT_AV_New_interop.CKT_AddMessage(Sno, ref msg);
        }

        /// <summary>
        /// Takes no Sno, so, unlike most members here, its signature is not tied to one device
        /// number.
        /// </summary>
        public int CKT_ChangeConnectionMode(int Mode)
        {
            return CKT_AV_New_interop.CKT_ChangeConnectionMode(Mode);
        }

        /// <summary>
        /// type and count go through unvalidated; what zero or negative values mean is left to the
        /// interop member.
        /// </summary>
        public int CKT_ClearClockingRecord(int Sno, int type, int count)
        {
            return CKT_AV_New_interop.CKT_ClearClockingRecord(Sno, type, count);
        }

        public int CKT_ComDaemon()
        {
            return CKT_AV_New_interop.CKT_ComDaemon();
        }

        public int CKT_DeleteAdmins(int Sno)
        {
            return CKT_AV_New_interop.CKT_DeleteAdmins(Sno);
        }

        public int CKT_DeleteAllPersonInfo(int Sno)
        {
            return CKT_AV_New_interop.CKT_DeleteAllPersonInfo(Sno);
        }

        public int CKT_DeletePersonInfo(int Sno, int PersonID, int backupID)
        {
            return CKT_AV_New_interop.CKT_DeletePersonInfo(Sno, PersonID, backupID);
        }

        public int CKT_DelMessageByIndex(int Sno, int idx)
        {
            return CKT_AV_New_interop.CKT_DelMessageByIndex(Sno, idx);
        }

        public int CKT_DelPictureFile(int Sno, int usrID, string phead, string pfile)
        {
            return CKT_AV_New_interop.CKT_DelPictureFile(Sno, usrID, phead, pfile);
        }

        /// <summary>
        /// Void, so no status reaches the caller and success cannot be checked from a return value.
        /// </summary>
        public void CKT_Disconnect()
        {
            CKT_AV_New_interop.CKT_Disconnect();
        }

        public int CKT_EraseAllPerson(int Sno)
        {
            return CKT_AV_New_interop.CKT_EraseAllPerson(Sno);
        }

        public int CKT_ForceOpenLock(int Sno)
        {
            return CKT_AV_New_interop.CKT_ForceOpenLock(Sno);
        }

        /// <summary>
        /// The address is an int supplied by the caller; this class keeps no record of earlier
        /// results, so choosing which values to pass here is entirely the caller's job.
        /// </summary>
        public int CKT_FreeMemory(int address)
        {
            return CKT_AV_New_interop.CKT_FreeMemory(address);
        }

        /// <summary>
        /// IntPtr arguments are passed through as they are; the caller owns the memory they point
        /// at and must keep it valid for the whole call.
        /// </summary>
        public int CKT_GetAllMessageHead(int Sno, IntPtr mh)
        {
            return CKT_AV_New_interop.CKT_GetAllMessageHead(Sno, mh);
        }

        /// <summary>
        /// ppLongRun is set through ref and the class holds no copy. To pass that value on to a
        /// method taking pLongRun, such as CKT_GetClockingRecordProgress, the caller must keep it.
        /// </summary>
        public int CKT_GetClockingNewRecordEx(int Sno, ref int ppLongRun)
        {
            return CKT_AV_New_interop.CKT_GetClockingNewRecordEx(Sno, ref ppLongRun);
        }

        /// <summary>
        /// userid, starttime and endtime are uint here, while person ids elsewhere are int. No
        /// conversion is done, so a caller holding an int id must cast it, and a negative int
        /// becomes a large uint: for example, -1 becomes 4294967295.
        /// </summary>
        public int CKT_GetClockingRecordBy(int Sno, ref int ppLongRun, uint userid, uint starttime, uint endtime)
        {
            return CKT_AV_New_interop.CKT_GetClockingRecordBy(Sno, ref ppLongRun, userid, starttime, endtime);
        }

        /// <summary>
        /// cnt is passed by ref, so the caller must supply an assigned variable; its value goes in,
        /// and whatever the interop member leaves in it comes back.
        /// </summary>
        public int CKT_GetClockingRecordCountBy(int Sno, uint userid, uint starttime, uint endtime, ref uint cnt)
        {
            return CKT_AV_New_interop.CKT_GetClockingRecordCountBy(Sno, userid, starttime, endtime, ref cnt);
        }

        public int CKT_GetClockingRecordEx(int Sno, ref int ppLongRun)
        {
            return CKT_AV_New_interop.CKT_GetClockingRecordEx(Sno, ref ppLongRun);
        }

        /// <summary>
        /// All three ref ints are handed over together; the int return and these values are both
        /// left for the caller to interpret.
        /// </summary>
        public int CKT_GetClockingRecordProgress(int pLongRun, ref int pRecCount, ref int pRetCount, ref int ppPersons)
        {
            return CKT_AV_New_interop.CKT_GetClockingRecordProgress(pLongRun, ref pRecCount, ref pRetCount, ref ppPersons);
        }

        public int CKT_GetCounts(int Sno, ref int pPersonCount, ref int pFPCount, ref int pClockingsCount)
        {
            return CKT_AV_New_interop.CKT_GetCounts(Sno, ref pPersonCount, ref pFPCount, ref pClockingsCount);
        }

        /// <summary>
        /// Caller-allocated byte arrays such as dst, code and MMID are passed without length
        /// checks; a null or short array is not caught here.
        /// </summary>
        public int CKT_GetDaylightSavingTime(int Sno, byte[] dst)
        {
            return CKT_AV_New_interop.CKT_GetDaylightSavingTime(Sno, dst);
        }

        public int CKT_GetDeviceClock(int Sno, ref CKT_AV.DATETIMEINFO pDateTimeInfo)
        {
            return CKT_AV_New_interop.CKT_GetDeviceClock(Sno, ref pDateTimeInfo);
        }

        public int CKT_GetDeviceCode(int Sno, byte[] code)
        {
            return CKT_AV_New_interop.CKT_GetDeviceCode(Sno, code);
        }

        public int CKT_GetDeviceInfo(int Sno, ref CKT_AV.DEVICEINFO devinfo)
        {
            return CKT_AV_New_interop.CKT_GetDeviceInfo(Sno, ref devinfo);
        }

        public int CKT_GetDeviceInfoEx(int Sno, ref CKT_AV.DEVICEINFO devinfo)
        {
            return CKT_AV_New_interop.CKT_GetDeviceInfoEx(Sno, ref devinfo);
        }

        public int CKT_GetDeviceNetInfo(int Sno, ref CKT_AV.NETINFO pNetInfo)
        {
            return CKT_AV_New_interop.CKT_GetDeviceNetInfo(Sno, ref pNetInfo);
        }

        public int CKT_GetDoorState(int Sno, ref int pState)
        {
            return CKT_AV_New_interop.CKT_GetDoorState(Sno, ref pState);
        }

        public int CKT_GetFactoryInfoCode(int Sno, byte[] code)
        {
            return CKT_AV_New_interop.CKT_GetFactoryInfoCode(Sno, code);
        }

        /// <summary>
        /// FPRawData is the caller's array and is handed over unchanged; PersonID and FPID are not
        /// range-checked.
        /// </summary>
        public int CKT_GetFPRawData(int Sno, int PersonID, int FPID, byte[] FPRawData)
        {
            return CKT_AV_New_interop.CKT_GetFPRawData(Sno, PersonID, FPID, FPRawData);
        }

        public int CKT_GetFPRawDataSaveFile(int Sno, int PersonID, int FPID, string FPDataFilename)
        {
            return CKT_AV_New_interop.CKT_GetFPRawDataSaveFile(Sno, PersonID, FPID, FPDataFilename);
        }

        /// <summary>
        /// pFPData and FPDataLen come back through ref as ints; this method does not read or
        /// release anything pFPData refers to.
        /// </summary>
        public int CKT_GetFPTemplate(int Sno, int PersonID, int FPID, ref int pFPData, ref int FPDataLen)
        {
            return CKT_AV_New_interop.CKT_GetFPTemplate(Sno, PersonID, FPID, ref pFPData, ref FPDataLen);
        }

        public int CKT_GetFPTemplateSaveFile(int Sno, int PersonID, int FPID, string FPDataFilename)
        {
            return CKT_AV_New_interop.CKT_GetFPTemplateSaveFile(Sno, PersonID, FPID, FPDataFilename);
        }

        public int CKT_GetGPRS(int Sno, ref CKT_AV.GPRSinfo gpsi)
        {
            return CKT_AV_New_interop.CKT_GetGPRS(Sno, ref gpsi);
        }

        public int CKT_GetGroup(int Sno, int ord, int[] grp)
        {
            return CKT_AV_New_interop.CKT_GetGroup(Sno, ord, grp);
        }

        public int CKT_GetHitRingInfo(int Sno, IntPtr hri)
        {
            return CKT_AV_New_interop.CKT_GetHitRingInfo(Sno, hri);
        }

        public int CKT_GetKQState(int Sno, ref CKT_AV.CKT_KQState kqs)
        {
            return CKT_AV_New_interop.CKT_GetKQState(Sno, ref kqs);
        }

        public int CKT_GetMachineNumber(int Sno, byte[] MMID)
        {
            return CKT_AV_New_interop.CKT_GetMachineNumber(Sno, MMID);
        }

        public int CKT_GetMessageByIndex(int Sno, int idx, ref CKT_AV.CKT_MessageInfo msg)
        {
            return CKT_AV_New_interop.CKT_GetMessageByIndex(Sno, idx, ref msg);
        }

        public int CKT_GetPictureFile(int Sno, int usrID, string phead, string pfile)
        {
            return CKT_AV_New_interop.CKT_GetPictureFile(Sno, usrID, phead, pfile);
        }

        /// <summary>
        /// ts is an IntPtr to memory the caller allocates, and RetCount is set through ref;
        /// reqcount is not compared with the size of that memory here.
        /// </summary>
        public int CKT_GetPictureFileHead(int Sno, int param, int reqcount, IntPtr ts, ref int RetCount)
        {
            return CKT_AV_New_interop.CKT_GetPictureFileHead(Sno, param, reqcount, ts, ref RetCount);
        }

        /// <summary>
        /// width, heigh and data are passed straight through, with no check of data's length
        /// against width times heigh.
        /// </summary>
        public int CKT_GetRealTimeImage(int Sno, ref int width, ref int heigh, byte[] data)
        {
            return CKT_AV_New_interop.CKT_GetRealTimeImage(Sno, ref width, ref heigh, data);
        }

        public int CKT_GetStateChangeInfo(int Sno, int ord, byte[] sc)
        {
            return CKT_AV_New_interop.CKT_GetStateChangeInfo(Sno, ord, sc);
        }

        public int CKT_GetTimeSection(int Sno, int ord, IntPtr ts)
        {
            return CKT_AV_New_interop.CKT_GetTimeSection(Sno, ord, ts);
        }

        public int CKT_GetWifiInfo(int Sno, ref CKT_AV.WifiInfo wi)
        {
            return CKT_AV_New_interop.CKT_GetWifiInfo(Sno, ref wi);
        }

        /// <summary>
        /// ppPersons arrives as an int through ref; nothing here releases what it refers to, and
        /// pRecordCount is the caller's to interpret.
        /// </summary>
        public int CKT_ListPersonInfo(int Sno, ref int pRecordCount, ref int ppPersons)
        {
            return CKT_AV_New_interop.CKT_ListPersonInfo(Sno, ref pRecordCount, ref ppPersons);
        }

        public int CKT_ListPersonInfoEx(int Sno, ref int ppLongRun)
        {
            return CKT_AV_New_interop.CKT_ListPersonInfoEx(Sno, ref ppLongRun);
        }

        public int CKT_ListPersonProgress(int pLongRun, ref int pRecCount, ref int pRetCount, ref int ppPersons)
        {
            return CKT_AV_New_interop.CKT_ListPersonProgress(pLongRun, ref pRecCount, ref pRetCount, ref ppPersons);
        }

        public int CKT_ListPersonProgressEx(int pLongRun, ref int pRecCount, ref int pRetCount, ref int ppPersons)
        {
            return CKT_AV_New_interop.CKT_ListPersonProgressEx(pLongRun, ref pRecCount, ref pRetCount, ref ppPersons);
        }

        public int CKT_ListPersonProgressLongName(int pLongRun, ref int pRecCount, ref int pRetCount, ref int ppPersons)
        {
            return CKT_AV_New_interop.CKT_ListPersonProgressLongName(pLongRun, ref pRecCount, ref pRetCount, ref ppPersons);
        }

        public int CKT_ModifyDeviceSno(int Sno, int num)
        {
            return CKT_AV_New_interop.CKT_ModifyDeviceSno(Sno, num);
        }

        /// <summary>
        /// Takes PERSONINFO, while CKT_ModifyPersonInfoLongName takes PERSONINFOEX, so the caller
        /// picks the method and the struct type together; both are passed by ref.
        /// </summary>
        public int CKT_ModifyPersonInfo(int Sno, ref CKT_AV.PERSONINFO person)
        {
            return CKT_AV_New_interop.CKT_ModifyPersonInfo(Sno, ref person);
        }

        public int CKT_ModifyPersonInfoLongName(int Sno, ref CKT_AV.PERSONINFOEX person)
        {
            return CKT_AV_New_interop.CKT_ModifyPersonInfoLongName(Sno, ref person);
        }

        public int CKT_NetDaemon()
        {
            return CKT_AV_New_interop.CKT_NetDaemon();
        }

        /// <summary>
        /// ref byte passes a reference to one byte variable, for example ref data[0], and FPDataLen
        /// is passed separately; neither is checked here, so a length larger than the array is not
        /// caught.
        /// </summary>
        public int CKT_PutFPRawData(int Sno, int PersonID, int FPID, ref byte FPRawData, int FPDataLen)
        {
            return CKT_AV_New_interop.CKT_PutFPRawData(Sno, PersonID, FPID, ref FPRawData, FPDataLen);
        }

        public int CKT_PutFPRawDataLoadFile(int Sno, int PersonID, int FPID, string FPDataFilename)
        {
            return CKT_AV_New_interop.CKT_PutFPRawDataLoadFile(Sno, PersonID, FPID, FPDataFilename);
        }

        /// <summary>
        /// Unlike CKT_PutFPRawData, the data goes as a byte[] rather than ref byte; FPDataLen is
        /// still passed separately and is not compared with pFPData.Length.
        /// </summary>
        public int CKT_PutFPTemplate(int Sno, int PersonID, int FPID, byte[] pFPData, int FPDataLen)
        {
            return CKT_AV_New_interop.CKT_PutFPTemplate(Sno, PersonID, FPID, pFPData, FPDataLen);
        }

        public int CKT_PutFPTemplateLoadFile(int Sno, int PersonID, int FPID, string FPDataFilename)
        {
            return CKT_AV_New_interop.CKT_PutFPTemplateLoadFile(Sno, PersonID, FPID, FPDataFilename);
        }

        public int CKT_ReadRealtimeClocking(ref int ppClockings)
        {
            return CKT_AV_New_interop.CKT_ReadRealtimeClocking(ref ppClockings);
        }

        public int CKT_RegisterFPRawData(int Sno, int userid, byte backcode, byte regcnt)
        {
            return CKT_AV_New_interop.CKT_RegisterFPRawData(Sno, userid, backcode, regcnt);
        }

        /// <summary>
        /// Addr is forwarded as given; this class stores no address.
        /// </summary>
        public int CKT_RegisterNet(int Sno, string Addr)
        {
            return CKT_AV_New_interop.CKT_RegisterNet(Sno, Addr);
        }

        public int CKT_RegisterNet_Login(int Sno, string Addr, string username, string userpass)
        {
            return CKT_AV_New_interop.CKT_RegisterNet_Login(Sno, Addr, username, userpass);
        }

        public int CKT_RegisterSno(int Sno, int ComPort)
        {
            return CKT_AV_New_interop.CKT_RegisterSno(Sno, ComPort);
        }

        public int CKT_RegisterUSB(int Sno, int Index)
        {
            return CKT_AV_New_interop.CKT_RegisterUSB(Sno, Index);
        }

        public int CKT_RemoteSetDevice(int Sno)
        {
            return CKT_AV_New_interop.CKT_RemoteSetDevice(Sno);
        }

        public int CKT_ReportConnections(ref int ppSno)
        {
            return CKT_AV_New_interop.CKT_ReportConnections(ref ppSno);
        }

        public int CKT_ResetDevice(int Sno)
        {
            return CKT_AV_New_interop.CKT_ResetDevice(Sno);
        }

        public int CKT_SetAutoUpdate(int Sno, int AutoUpdate)
        {
            return CKT_AV_New_interop.CKT_SetAutoUpdate(Sno, AutoUpdate);
        }

        public int CKT_SetComparePrecision(int Sno, int bdjd)
        {
            return CKT_AV_New_interop.CKT_SetComparePrecision(Sno, bdjd);
        }

        public int CKT_SetComparePrecisionEx(int Sno, int bdjd11, int bdjd1n)
        {
            return CKT_AV_New_interop.CKT_SetComparePrecisionEx(Sno, bdjd11, bdjd1n);
        }

        /// <summary>
        /// Like CKT_SetNetTimeouts, takes no Sno; LTime is forwarded without any range check.
        /// </summary>
        public int CKT_SetComTimeouts(int LTime)
        {
            return CKT_AV_New_interop.CKT_SetComTimeouts(LTime);
        }

        public int CKT_SetDateTimeFormat(int Sno, int dateF, int timeF)
        {
            return CKT_AV_New_interop.CKT_SetDateTimeFormat(Sno, dateF, timeF);
        }

        public int CKT_SetDaylightSavingTime(int Sno, byte[] dst)
        {
            return CKT_AV_New_interop.CKT_SetDaylightSavingTime(Sno, dst);
        }

        public int CKT_SetDefaultAuth(int Sno, int Auth)
        {
            return CKT_AV_New_interop.CKT_SetDefaultAuth(Sno, Auth);
        }

        public int CKT_SetDefaultVerify(int Sno, int val)
        {
            return CKT_AV_New_interop.CKT_SetDefaultVerify(Sno, val);
        }

        /// <summary>
        /// Password is forwarded as given; this class does not store, trim or check it.
        /// </summary>
        public int CKT_SetDeviceAdminPassword(int Sno, string Password)
        {
            return CKT_AV_New_interop.CKT_SetDeviceAdminPassword(Sno, Password);
        }

        public int CKT_SetDeviceClock(int Sno, ref CKT_AV.DATETIMEINFO pDateTimeInfo)
        {
            return CKT_AV_New_interop.CKT_SetDeviceClock(Sno, ref pDateTimeInfo);
        }

        /// <summary>
        /// Year is a ushort and month and day are bytes. No calendar check is made here.
        /// </summary>
        public int CKT_SetDeviceDate(int Sno, ushort Year, byte Month, byte Day)
        {
            return CKT_AV_New_interop.CKT_SetDeviceDate(Sno, Year, Month, Day);
        }

        public int CKT_SetDeviceGateway(int Sno, byte[] Gate)
        {
            return CKT_AV_New_interop.CKT_SetDeviceGateway(Sno, Gate);
        }

        public int CKT_SetDeviceIPAddr(int Sno, byte[] IP)
        {
            return CKT_AV_New_interop.CKT_SetDeviceIPAddr(Sno, IP);
        }

        public int CKT_SetDeviceMAC(int Sno, byte[] MAC)
        {
            return CKT_AV_New_interop.CKT_SetDeviceMAC(Sno, MAC);
        }

        public int CKT_SetDeviceMask(int Sno, byte[] Mask)
        {
            return CKT_AV_New_interop.CKT_SetDeviceMask(Sno, Mask);
        }

        public int CKT_SetDeviceMode(int Sno, int Mode)
        {
            return CKT_AV_New_interop.CKT_SetDeviceMode(Sno, Mode);
        }

        public int CKT_SetDevicePort(int Sno, int Pno)
        {
            return CKT_AV_New_interop.CKT_SetDevicePort(Sno, Pno);
        }

        public int CKT_SetDeviceServerIPAddr(int Sno, byte[] Svr)
        {
            return CKT_AV_New_interop.CKT_SetDeviceServerIPAddr(Sno, Svr);
        }

        /// <summary>
        /// Hour, Minute and Second are bytes, so values up to 255 compile and reach the interop
        /// member; nothing here limits them to 23, 59 or 59.
        /// </summary>
        public int CKT_SetDeviceTime(int Sno, byte Hour, byte Minute, byte Second)
        {
            return CKT_AV_New_interop.CKT_SetDeviceTime(Sno, Hour, Minute, Second);
        }

        public int CKT_SetDoor(int Sno, int Second)
        {
            return CKT_AV_New_interop.CKT_SetDoor(Sno, Second);
        }

        public int CKT_SetDoorAlarmDelay(int Sno, int Second)
        {
            return CKT_AV_New_interop.CKT_SetDoorAlarmDelay(Sno, Second);
        }

        public int CKT_SetFixWGHead(int Sno, int WGHead)
        {
            return CKT_AV_New_interop.CKT_SetFixWGHead(Sno, WGHead);
        }

        public int CKT_SetGPRS(int Sno, ref CKT_AV.GPRSinfo gpsi)
        {
            return CKT_AV_New_interop.CKT_SetGPRS(Sno, ref gpsi);
        }

        /// <summary>
        /// grp is the caller's array; neither its length nor ord is checked.
        /// </summary>
        public int CKT_SetGroup(int Sno, int ord, int[] grp)
        {
            return CKT_AV_New_interop.CKT_SetGroup(Sno, ord, grp);
        }

        /// <summary>
        /// ring is passed by ref, so the caller must supply an assigned RINGTIME; ord is not
        /// range-checked.
        /// </summary>
        public int CKT_SetHitRingInfo(int Sno, int ord, ref CKT_AV.RINGTIME ring)
        {
            return CKT_AV_New_interop.CKT_SetHitRingInfo(Sno, ord, ref ring);
        }

        public int CKT_SetKQState(int Sno, ref CKT_AV.CKT_KQState kqs)
        {
            return CKT_AV_New_interop.CKT_SetKQState(Sno, ref kqs);
        }

        public int CKT_SetNetTimeouts(int LTime)
        {
            return CKT_AV_New_interop.CKT_SetNetTimeouts(LTime);
        }

        public int CKT_SetRealtimeMode(int Sno, int RealMode)
        {
            return CKT_AV_New_interop.CKT_SetRealtimeMode(Sno, RealMode);
        }

        public int CKT_SetRepeatKQ(int Sno, int time)
        {
            return CKT_AV_New_interop.CKT_SetRepeatKQ(Sno, time);
        }

        public int CKT_SetRingAllow(int Sno, int type)
        {
            return CKT_AV_New_interop.CKT_SetRingAllow(Sno, type);
        }

        public int CKT_SetSleepTime(int Sno, int min)
        {
            return CKT_AV_New_interop.CKT_SetSleepTime(Sno, min);
        }

        public int CKT_SetSpeakerVolume(int Sno, int Volume)
        {
            return CKT_AV_New_interop.CKT_SetSpeakerVolume(Sno, Volume);
        }

        public int CKT_SetStateChangeInfo(int Sno, int ord, byte[] sc)
        {
            return CKT_AV_New_interop.CKT_SetStateChangeInfo(Sno, ord, sc);
        }

        /// <summary>
        /// ts is a managed TIMESECT array here, while CKT_GetTimeSection takes an IntPtr, so
        /// reading and writing time sections use different buffer types.
        /// </summary>
        public int CKT_SetTimeSection(int Sno, int ord, CKT_AV.TIMESECT[] ts)
        {
            return CKT_AV_New_interop.CKT_SetTimeSection(Sno, ord, ts);
        }

        public int CKT_SetWG(int Sno, int WGMode)
        {
            return CKT_AV_New_interop.CKT_SetWG(Sno, WGMode);
        }

        public int CKT_SetWifiInfo(int Sno, ref CKT_AV.WifiInfo wi)
        {
            return CKT_AV_New_interop.CKT_SetWifiInfo(Sno, ref wi);
        }

        public int CKT_SetWorkCode(int Sno, int Mode)
        {
            return CKT_AV_New_interop.CKT_SetWorkCode(Sno, Mode);
        }

        /// <summary>
        /// Void, like CKT_Disconnect, so no status reaches the caller.
        /// </summary>
        public void CKT_UnregisterSnoNet(int Sno)
        {
            CKT_AV_New_interop.CKT_UnregisterSnoNet(Sno);
        }

        public int CKT_UploadFile(int Sno, ref CKT_AV.UploadFile uf)
        {
            return CKT_AV_New_interop.CKT_UploadFile(Sno, ref uf);
        }

        public int CKT_VerifyFirmware(int Sno, ref CKT_AV.VerifyFirmware vf)
        {
            return CKT_AV_New_interop.CKT_VerifyFirmware(Sno, ref vf);
        }

        /// <summary>
        /// Forwards like CKT_RegisterNet, with port added between sno and Addr; all arguments are
        /// passed by position, so their order must match the interop member exactly.
        /// </summary>
        public int CKT_RegisterNetWithPort(int sno, int port, string Addr)
        {
            return CKT_AV_New_interop.CKT_RegisterNetWithPort(sno, port, Addr);
        }

        /// <summary>
        /// username and userpass are forwarded as given and are not kept by this class.
        /// </summary>
        public int CKT_RegisterNetWithPort_Login(int sno, int port, string Addr, string username, string userpass)
        {
            return CKT_AV_New_interop.CKT_RegisterNetWithPort_Login(sno, port, Addr, username, userpass);
        }
    }
}
