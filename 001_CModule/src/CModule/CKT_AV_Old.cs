/*
 * Exposes the device library's functions through IAVInterop, mostly by handing each call's
 * arguments unchanged to the static member of the same name on CKT_AV_Old_interop and returning
 * its result as is. No member checks ranges, converts values or reads return codes. Whether an
 * input is valid, and what an int result means, is settled between the caller and the native side.
 * Results come back in one of three ways: the return value, ref parameters the callee writes, or
 * arrays and IntPtr buffers the caller supplies and sizes. Apart from the clocking property, the
 * class holds no state. Counts, addresses and long-running handles written out through ref ints
 * therefore live only in the caller's variables and must be kept there between calls.
 */
using System;
using ToolKit;
using System.Windows.Forms;

namespace CModule
{
    namespace Devices
    {
        /// <summary>
        /// Because it implements IAVInterop, code that holds it as the interface never names
        /// CKT_AV_Old_interop. The interop members are reached only through static calls, so no
        /// interop instance is created or owned here.
        /// </summary>
        public class CKT_AV_Old : IAVInterop
        {
            /// <summary>
            /// Backing store for clocking; it holds the default value of CKT_AV.CLOCKINGRECORD
            /// until the property is set.
            /// </summary>
            CKT_AV.CLOCKINGRECORD _clocking;

            /// <summary>
            /// Plain get and set with no validation. None of the methods below read or write
            /// _clocking, so setting it does not change any device call.
            /// </summary>
            public CKT_AV.CLOCKINGRECORD clocking
            {
                get { return _clocking; }
                set { _clocking = value; }
            }

            /// <summary>
            /// Source is an address held in an int, and Length is the byte count forwarded with it.
            /// Destination is ref, so the caller's CLOCKINGRECORD variable holds whatever the
            /// callee wrote.
            /// </summary>
            public bool RtlMoveMemory(ref CKT_AV.CLOCKINGRECORD Destination, int Source, int Length)
            {
                return CKT_AV_Old_interop.RtlMoveMemory(ref Destination, Source, Length);
            }

            /// <summary>
            /// Same pattern for a PERSONINFO destination. Length is passed on without being
            /// compared to the struct's size, so the caller must match the two.
            /// </summary>
            public bool RtlMoveMemory(ref CKT_AV.PERSONINFO Destination, int Source, int Length)
            {
                return CKT_AV_Old_interop.RtlMoveMemory(ref Destination, Source, Length);
            }

            /// <summary>
            /// PERSONINFOEX variant, the same type that CKT_ModifyPersonInfoLongName takes. Length
            /// is again forwarded unchecked.
            /// </summary>
            public bool RtlMoveMemory(ref CKT_AV.PERSONINFOEX Destination, int Source, int Length)
            {
                return CKT_AV_Old_interop.RtlMoveMemory(ref Destination, Source, Length);
            }

            /// <summary>
            /// Writes into a single int through ref. An int is 4 bytes, so a Length of 4 fills
            /// exactly that variable.
            /// </summary>
            public bool RtlMoveMemory(ref int Destination, int Source, int Length)
            {
                return CKT_AV_Old_interop.RtlMoveMemory(ref Destination, Source, Length);
            }

            /// <summary>
            /// The array is passed without ref, but the array object itself is shared, so bytes the
            /// callee writes land in the caller's array. The caller must allocate at least Length
            /// bytes beforehand.
            /// </summary>
            public bool RtlMoveMemory(byte[] Destination, int Source, int Length)
            {
                return CKT_AV_Old_interop.RtlMoveMemory(Destination, Source, Length);
            }

            /// <summary>
            /// lpSystemTime is filled through ref. The method is void, so it reports no success or
            /// failure.
            /// </summary>
            public void GetLocalTime(ref CKT_AV.SYSTEMTIME lpSystemTime)
            {
                CKT_AV_Old_interop.GetLocalTime(ref lpSystemTime);
            }

            /// <summary>
            /// msg goes by ref, so any fields the callee writes back are visible to the caller. The
            /// int result is returned uninterpreted.
            /// </summary>
            public int CKT_AddMessage(int Sno, ref CKT_AV.CKT_MessageInfo msg)
            {
                return CKT_AV_Old_interop.CKT_AddMessage(Sno, ref msg);
            }

            /// <summary>
            /// Takes no Sno argument, so it names no single device.
            /// </summary>
            public int CKT_ChangeConnectionMode(int Mode)
            {
                return CKT_AV_Old_interop.CKT_ChangeConnectionMode(Mode);
            }

            /// <summary>
            /// type and count are forwarded as raw ints. A zero or negative count reaches the
            /// native side unchanged.
            /// </summary>
            public int CKT_ClearClockingRecord(int Sno, int type, int count)
            {
                return CKT_AV_Old_interop.CKT_ClearClockingRecord(Sno, type, count);
            }

            /// <summary>
            /// Takes no arguments, like CKT_NetDaemon. The wrapper adds no thread or loop, so the
            /// call itself runs on the calling thread.
            /// </summary>
            public int CKT_ComDaemon()
            {
                return CKT_AV_Old_interop.CKT_ComDaemon();
            }

            public int CKT_DeleteAdmins(int Sno)
            {
                return CKT_AV_Old_interop.CKT_DeleteAdmins(Sno);
            }

            public int CKT_DeleteAllPersonInfo(int Sno)
            {
                return CKT_AV_Old_interop.CKT_DeleteAllPersonInfo(Sno);
            }

            /// <summary>
            /// PersonID and backupID go through unchanged. Nothing here confirms the person exists
            /// before the delete is requested.
            /// </summary>
            public int CKT_DeletePersonInfo(int Sno, int PersonID, int backupID)
            {
                return CKT_AV_Old_interop.CKT_DeletePersonInfo(Sno, PersonID, backupID);
            }

            public int CKT_DelMessageByIndex(int Sno, int idx)
            {
                return CKT_AV_Old_interop.CKT_DelMessageByIndex(Sno, idx);
            }

            /// <summary>
            /// phead and pfile are forwarded as strings. How they are marshalled is set by the
            /// CKT_AV_Old_interop declaration, not by this class.
            /// </summary>
            public int CKT_DelPictureFile(int Sno, int usrID, string phead, string pfile)
            {
                return CKT_AV_Old_interop.CKT_DelPictureFile(Sno, usrID, phead, pfile);
            }

            /// <summary>
            /// Void, so a failed disconnect cannot be reported through this method.
            /// </summary>
            public void CKT_Disconnect()
            {
                CKT_AV_Old_interop.CKT_Disconnect();
            }

            public int CKT_EraseAllPerson(int Sno)
            {
                return CKT_AV_Old_interop.CKT_EraseAllPerson(Sno);
            }

            public int CKT_ForceOpenLock(int Sno)
            {
                return CKT_AV_Old_interop.CKT_ForceOpenLock(Sno);
            }

            /// <summary>
            /// The address arrives as an int. This class records no addresses from other calls, so
            /// the caller must pass back the exact value it received.
            /// </summary>
            public int CKT_FreeMemory(int address)
            {
                return CKT_AV_Old_interop.CKT_FreeMemory(address);
            }

            /// <summary>
            /// mh is a raw pointer. The caller allocates the buffer, makes it large enough for what
            /// the native side writes, and frees it afterwards. This wrapper neither allocates,
            /// copies nor frees memory.
            /// </summary>
            public int CKT_GetAllMessageHead(int Sno, IntPtr mh)
            {
                return CKT_AV_Old_interop.CKT_GetAllMessageHead(Sno, mh);
            }

            /// <summary>
            /// ppLongRun receives an int through ref. No copy is kept, so the caller must hold it
            /// for any later call that takes it back, such as a pLongRun argument.
            /// </summary>
            public int CKT_GetClockingNewRecordEx(int Sno, ref int ppLongRun)
            {
                return CKT_AV_Old_interop.CKT_GetClockingNewRecordEx(Sno, ref ppLongRun);
            }

            /// <summary>
            /// userid, starttime and endtime are uint and passed as is. Nothing here ensures
            /// starttime is not later than endtime.
            /// </summary>
            public int CKT_GetClockingRecordBy(int Sno, ref int ppLongRun, uint userid, uint starttime, uint endtime)
            {
                return CKT_AV_Old_interop.CKT_GetClockingRecordBy(Sno, ref ppLongRun, userid, starttime, endtime);
            }

            /// <summary>
            /// cnt is ref uint, so the count lands in the caller's variable. Its prior value is
            /// also passed in.
            /// </summary>
            public int CKT_GetClockingRecordCountBy(int Sno, uint userid, uint starttime, uint endtime, ref uint cnt)
            {
                return CKT_AV_Old_interop.CKT_GetClockingRecordCountBy(Sno, userid, starttime, endtime, ref cnt);
            }

            public int CKT_GetClockingRecordEx(int Sno, ref int ppLongRun)
            {
                return CKT_AV_Old_interop.CKT_GetClockingRecordEx(Sno, ref ppLongRun);
            }

            /// <summary>
            /// pLongRun goes by value; the other three by ref so the callee can write them.
            /// ppPersons arrives as an int, the same type RtlMoveMemory takes as Source.
            /// </summary>
            public int CKT_GetClockingRecordProgress(int pLongRun, ref int pRecCount, ref int pRetCount, ref int ppPersons)
            {
                return CKT_AV_Old_interop.CKT_GetClockingRecordProgress(pLongRun, ref pRecCount, ref pRetCount, ref ppPersons);
            }

            /// <summary>
            /// One call writes three separate counts back through ref into the caller's variables.
            /// </summary>
            public int CKT_GetCounts(int Sno, ref int pPersonCount, ref int pFPCount, ref int pClockingsCount)
            {
                return CKT_AV_Old_interop.CKT_GetCounts(Sno, ref pPersonCount, ref pFPCount, ref pClockingsCount);
            }

            /// <summary>
            /// dst is a caller-allocated array; its length is not checked here.
            /// </summary>
            public int CKT_GetDaylightSavingTime(int Sno, byte[] dst)
            {
                return CKT_AV_Old_interop.CKT_GetDaylightSavingTime(Sno, dst);
            }

            /// <summary>
            /// pDateTimeInfo is filled by the callee through ref.
            /// </summary>
            public int CKT_GetDeviceClock(int Sno, ref CKT_AV.DATETIMEINFO pDateTimeInfo)
            {
                return CKT_AV_Old_interop.CKT_GetDeviceClock(Sno, ref pDateTimeInfo);
            }

            /// <summary>
            /// code is a caller-sized byte buffer the callee writes into.
            /// </summary>
            public int CKT_GetDeviceCode(int Sno, byte[] code)
            {
                return CKT_AV_Old_interop.CKT_GetDeviceCode(Sno, code);
            }

            public int CKT_GetDeviceInfo(int Sno, ref CKT_AV.DEVICEINFO devinfo)
            {
                return CKT_AV_Old_interop.CKT_GetDeviceInfo(Sno, ref devinfo);
            }

            /// <summary>
            /// Takes the same DEVICEINFO type by ref as CKT_GetDeviceInfo, so both fill an
            /// identical layout.
            /// </summary>
            public int CKT_GetDeviceInfoEx(int Sno, ref CKT_AV.DEVICEINFO devinfo)
            {
                return CKT_AV_Old_interop.CKT_GetDeviceInfoEx(Sno, ref devinfo);
            }

            public int CKT_GetDeviceNetInfo(int Sno, ref CKT_AV.NETINFO pNetInfo)
            {
                return CKT_AV_Old_interop.CKT_GetDeviceNetInfo(Sno, ref pNetInfo);
            }

            public int CKT_GetDoorState(int Sno, ref int pState)
            {
                return CKT_AV_Old_interop.CKT_GetDoorState(Sno, ref pState);
            }

            public int CKT_GetFactoryInfoCode(int Sno, byte[] code)
            {
                return CKT_AV_Old_interop.CKT_GetFactoryInfoCode(Sno, code);
            }

            /// <summary>
            /// Writes raw fingerprint data into a caller-allocated array. CKT_GetFPRawDataSaveFile
            /// below writes to a file named by the caller instead.
            /// </summary>
            public int CKT_GetFPRawData(int Sno, int PersonID, int FPID, byte[] FPRawData)
            {
                return CKT_AV_Old_interop.CKT_GetFPRawData(Sno, PersonID, FPID, FPRawData);
            }

            public int CKT_GetFPRawDataSaveFile(int Sno, int PersonID, int FPID, string FPDataFilename)
            {
                return CKT_AV_Old_interop.CKT_GetFPRawDataSaveFile(Sno, PersonID, FPID, FPDataFilename);
            }

            ///<remarks>
            ///pFPData 多行指纹时这个返回第一个指纹的数据，实际上每个指纹的数据占256字节。
            ///</remarks>
            public int CKT_GetFPTemplate(int Sno, int PersonID, int FPID, ref int pFPData, ref int FPDataLen)
            {
                // Both pFPData and FPDataLen are written back through ref. pFPData holds an int
                // value rather than the data itself.
                return CKT_AV_Old_interop.CKT_GetFPTemplate(Sno, PersonID, FPID, ref pFPData, ref FPDataLen);
            }

            public int CKT_GetFPTemplateSaveFile(int Sno, int PersonID, int FPID, string FPDataFilename)
            {
                return CKT_AV_Old_interop.CKT_GetFPTemplateSaveFile(Sno, PersonID, FPID, FPDataFilename);
            }

            // 只有ZK3000/N3000A支持此功能
            public int CKT_GetGPRS(int Sno, ref CKT_AV.GPRSinfo gpsi)
            {
                return CKT_AV_Old_interop.CKT_GetGPRS(Sno, ref gpsi);
            }

            /// <summary>
            /// grp is an int array sized by the caller. ord is forwarded without a range check.
            /// </summary>
            public int CKT_GetGroup(int Sno, int ord, int[] grp)
            {
                return CKT_AV_Old_interop.CKT_GetGroup(Sno, ord, grp);
            }

            /// <summary>
            /// hri is a caller-owned raw buffer. CKT_SetHitRingInfo takes a RINGTIME by ref
            /// instead, so reading and writing use different shapes.
            /// </summary>
            public int CKT_GetHitRingInfo(int Sno, IntPtr hri)
            {
                return CKT_AV_Old_interop.CKT_GetHitRingInfo(Sno, hri);
            }

            public int CKT_GetKQState(int Sno, ref CKT_AV.CKT_KQState kqs)
            {
                return CKT_AV_Old_interop.CKT_GetKQState(Sno, ref kqs);
            }

            public int CKT_GetMachineNumber(int Sno, byte[] MMID)
            {
                return CKT_AV_Old_interop.CKT_GetMachineNumber(Sno, MMID);
            }

            public int CKT_GetMessageByIndex(int Sno, int idx, ref CKT_AV.CKT_MessageInfo msg)
            {
                return CKT_AV_Old_interop.CKT_GetMessageByIndex(Sno, idx, ref msg);
            }

            public int CKT_GetPictureFile(int Sno, int usrID, string phead, string pfile)
            {
                return CKT_AV_Old_interop.CKT_GetPictureFile(Sno, usrID, phead, pfile);
            }

            /// <summary>
            /// ts is a caller-owned buffer sized for reqcount entries. The number actually written
            /// comes back through RetCount.
            /// </summary>
            public int CKT_GetPictureFileHead(int Sno, int param, int reqcount, IntPtr ts, ref int RetCount)
            {
                return CKT_AV_Old_interop.CKT_GetPictureFileHead(Sno, param, reqcount, ts, ref RetCount);
            }

            /// <summary>
            /// width and heigh are ref, so the callee can write the image size back. data must
            /// already be allocated before the call.
            /// </summary>
            public int CKT_GetRealTimeImage(int Sno, ref int width, ref int heigh, byte[] data)
            {
                return CKT_AV_Old_interop.CKT_GetRealTimeImage(Sno, ref width, ref heigh, data);
            }

            public int CKT_GetStateChangeInfo(int Sno, int ord, byte[] sc)
            {
                return CKT_AV_Old_interop.CKT_GetStateChangeInfo(Sno, ord, sc);
            }

            /// <summary>
            /// Takes an IntPtr, while CKT_SetTimeSection takes a TIMESECT array. Reading back
            /// therefore needs the caller to marshal the buffer itself.
            /// </summary>
            public int CKT_GetTimeSection(int Sno, int ord, IntPtr ts)
            {
                return CKT_AV_Old_interop.CKT_GetTimeSection(Sno, ord, ts);
            }

            public int CKT_GetWifiInfo(int Sno, ref CKT_AV.WifiInfo wi)
            {
                return CKT_AV_Old_interop.CKT_GetWifiInfo(Sno, ref wi);
            }


            /// <summary>
            /// The count and ppPersons are both written through ref in one call.
            /// </summary>
            public int CKT_ListPersonInfo(int Sno, ref int pRecordCount, ref int ppPersons)
            {
                return CKT_AV_Old_interop.CKT_ListPersonInfo(Sno, ref pRecordCount, ref ppPersons);
            }

            /// <summary>
            /// Starts a listing whose int result is written to ppLongRun for the caller to keep.
            /// </summary>
            public int CKT_ListPersonInfoEx(int Sno, ref int ppLongRun)
            {
                return CKT_AV_Old_interop.CKT_ListPersonInfoEx(Sno, ref ppLongRun);
            }

            public int CKT_ListPersonProgress(int pLongRun, ref int pRecCount, ref int pRetCount, ref int ppPersons)
            {
                return CKT_AV_Old_interop.CKT_ListPersonProgress(pLongRun, ref pRecCount, ref pRetCount, ref ppPersons);
            }

            /// <summary>
            /// Has the same signature as CKT_ListPersonProgress and CKT_ListPersonProgressLongName.
            /// Calling the wrong one still compiles, because the types do not tell them apart.
            /// </summary>
            public int CKT_ListPersonProgressEx(int pLongRun, ref int pRecCount, ref int pRetCount, ref int ppPersons)
            {
                return CKT_AV_Old_interop.CKT_ListPersonProgressEx(pLongRun, ref pRecCount, ref pRetCount, ref ppPersons);
            }

            public int CKT_ListPersonProgressLongName(int pLongRun, ref int pRecCount, ref int pRetCount, ref int ppPersons)
            {
                return CKT_AV_Old_interop.CKT_ListPersonProgressLongName(pLongRun, ref pRecCount, ref pRetCount, ref ppPersons);
            }

            /// <summary>
            /// num is forwarded as the new value without any check here.
            /// </summary>
            public int CKT_ModifyDeviceSno(int Sno, int num)
            {
                return CKT_AV_Old_interop.CKT_ModifyDeviceSno(Sno, num);
            }

            /// <summary>
            /// person goes by ref, so the struct is both sent and open to being written back.
            /// </summary>
            public int CKT_ModifyPersonInfo(int Sno, ref CKT_AV.PERSONINFO person)
            {
                return CKT_AV_Old_interop.CKT_ModifyPersonInfo(Sno, ref person);
            }

            public int CKT_ModifyPersonInfoLongName(int Sno, ref CKT_AV.PERSONINFOEX person)
            {
                return CKT_AV_Old_interop.CKT_ModifyPersonInfoLongName(Sno, ref person);
            }

            public int CKT_NetDaemon()
            {
                return CKT_AV_Old_interop.CKT_NetDaemon();
            }

            /// <summary>
            /// Takes one byte by ref plus a length, where CKT_PutFPTemplate takes a byte array. The
            /// ref is forwarded unchanged.
            /// </summary>
            public int CKT_PutFPRawData(int Sno, int PersonID, int FPID, ref byte FPRawData, int FPDataLen)
            {
                return CKT_AV_Old_interop.CKT_PutFPRawData(Sno, PersonID, FPID, ref FPRawData, FPDataLen);
            }

            public int CKT_PutFPRawDataLoadFile(int Sno, int PersonID, int FPID, string FPDataFilename)
            {
                return CKT_AV_Old_interop.CKT_PutFPRawDataLoadFile(Sno, PersonID, FPID, FPDataFilename);
            }


            /// <summary>
            /// pFPData and FPDataLen are separate, and nothing checks that FPDataLen does not
            /// exceed pFPData.Length.
            /// </summary>
            public int CKT_PutFPTemplate(int Sno, int PersonID, int FPID, byte[] pFPData, int FPDataLen)
            {
                return CKT_AV_Old_interop.CKT_PutFPTemplate(Sno, PersonID, FPID, pFPData, FPDataLen);
            }

            public int CKT_PutFPTemplateLoadFile(int Sno, int PersonID, int FPID, string FPDataFilename)
            {
                return CKT_AV_Old_interop.CKT_PutFPTemplateLoadFile(Sno, PersonID, FPID, FPDataFilename);
            }

            /// <summary>
            /// No Sno argument. ppClockings is written back as an int through ref.
            /// </summary>
            public int CKT_ReadRealtimeClocking(ref int ppClockings)
            {
                return CKT_AV_Old_interop.CKT_ReadRealtimeClocking(ref ppClockings);
            }

            ///<remarks>
            ///regcnt 指纹登记数量，建议 3 正常，最大为 10
            ///</remarks>
            public int CKT_RegisterFPRawData(int Sno, int userid, byte backcode, byte regcnt)
            {
                // regcnt is a byte, so any value from 0 to 255 compiles. A value like 12 is
                // forwarded unchanged, since nothing here enforces the remark's limit.
                return CKT_AV_Old_interop.CKT_RegisterFPRawData(Sno, userid, backcode, regcnt);
            }


            /// <summary>
            /// Registers Sno against the string Addr. CKT_RegisterSno and CKT_RegisterUSB below
            /// take a port number or an index instead.
            /// </summary>
            public int CKT_RegisterNet(int Sno, string Addr)
            {
                return CKT_AV_Old_interop.CKT_RegisterNet(Sno, Addr);
            }

            public int CKT_RegisterSno(int Sno, int ComPort)
            {
                return CKT_AV_Old_interop.CKT_RegisterSno(Sno, ComPort);
            }

            public int CKT_RegisterUSB(int Sno, int Index)
            {
                return CKT_AV_Old_interop.CKT_RegisterUSB(Sno, Index);
            }

            public int CKT_RemoteSetDevice(int Sno)
            {
                return CKT_AV_Old_interop.CKT_RemoteSetDevice(Sno);
            }

            /// <summary>
            /// ppSno is written back through ref as a single int.
            /// </summary>
            public int CKT_ReportConnections(ref int ppSno)
            {
                return CKT_AV_Old_interop.CKT_ReportConnections(ref ppSno);
            }

            public int CKT_ResetDevice(int Sno)
            {
                return CKT_AV_Old_interop.CKT_ResetDevice(Sno);
            }

            public int CKT_SetAutoUpdate(int Sno, int AutoUpdate)
            {
                return CKT_AV_Old_interop.CKT_SetAutoUpdate(Sno, AutoUpdate);
            }

            public int CKT_SetComparePrecision(int Sno, int bdjd)
            {
                return CKT_AV_Old_interop.CKT_SetComparePrecision(Sno, bdjd);
            }

            /// <summary>
            /// Two separate precision values are forwarded, where CKT_SetComparePrecision takes
            /// one.
            /// </summary>
            public int CKT_SetComparePrecisionEx(int Sno, int bdjd11, int bdjd1n)
            {
                return CKT_AV_Old_interop.CKT_SetComparePrecisionEx(Sno, bdjd11, bdjd1n);
            }

            /// <summary>
            /// Takes no Sno, like CKT_SetNetTimeouts, so the timeout names no device.
            /// </summary>
            public int CKT_SetComTimeouts(int LTime)
            {
                return CKT_AV_Old_interop.CKT_SetComTimeouts(LTime);
            }

            public int CKT_SetDateTimeFormat(int Sno, int dateF, int timeF)
            {
                return CKT_AV_Old_interop.CKT_SetDateTimeFormat(Sno, dateF, timeF);
            }

            public int CKT_SetDaylightSavingTime(int Sno, byte[] dst)
            {
                return CKT_AV_Old_interop.CKT_SetDaylightSavingTime(Sno, dst);
            }

            public int CKT_SetDefaultAuth(int Sno, int Auth)
            {
                return CKT_AV_Old_interop.CKT_SetDefaultAuth(Sno, Auth);
            }

            public int CKT_SetDefaultVerify(int Sno, int val)
            {
                return CKT_AV_Old_interop.CKT_SetDefaultVerify(Sno, val);
            }

            /// <summary>
            /// Password is forwarded as a plain string with no length or content check here.
            /// </summary>
            public int CKT_SetDeviceAdminPassword(int Sno, string Password)
            {
                return CKT_AV_Old_interop.CKT_SetDeviceAdminPassword(Sno, Password);
            }

            public int CKT_SetDeviceClock(int Sno, ref CKT_AV.DATETIMEINFO pDateTimeInfo)
            {
                return CKT_AV_Old_interop.CKT_SetDeviceClock(Sno, ref pDateTimeInfo);
            }

            /// <summary>
            /// Year is a ushort and Month and Day are bytes, and nothing checks the calendar. Month
            /// 2 with Day 30 is forwarded unchanged.
            /// </summary>
            public int CKT_SetDeviceDate(int Sno, ushort Year, byte Month, byte Day)
            {
                return CKT_AV_Old_interop.CKT_SetDeviceDate(Sno, Year, Month, Day);
            }

            public int CKT_SetDeviceGateway(int Sno, byte[] Gate)
            {
                return CKT_AV_Old_interop.CKT_SetDeviceGateway(Sno, Gate);
            }

            /// <summary>
            /// IP goes as a byte array whose length this class does not check. The gateway, MAC,
            /// mask and server address setters nearby behave the same way.
            /// </summary>
            public int CKT_SetDeviceIPAddr(int Sno, byte[] IP)
            {
                return CKT_AV_Old_interop.CKT_SetDeviceIPAddr(Sno, IP);
            }

            public int CKT_SetDeviceMAC(int Sno, byte[] MAC)
            {
                return CKT_AV_Old_interop.CKT_SetDeviceMAC(Sno, MAC);
            }

            public int CKT_SetDeviceMask(int Sno, byte[] Mask)
            {
                return CKT_AV_Old_interop.CKT_SetDeviceMask(Sno, Mask);
            }

            public int CKT_SetDeviceMode(int Sno, int Mode)
            {
                return CKT_AV_Old_interop.CKT_SetDeviceMode(Sno, Mode);
            }

            public int CKT_SetDevicePort(int Sno, int Pno)
            {
                return CKT_AV_Old_interop.CKT_SetDevicePort(Sno, Pno);
            }

            public int CKT_SetDeviceServerIPAddr(int Sno, byte[] Svr)
            {
                return CKT_AV_Old_interop.CKT_SetDeviceServerIPAddr(Sno, Svr);
            }

            /// <summary>
            /// Hour, Minute and Second are bytes with no range check, so an hour of 25 reaches the
            /// native side.
            /// </summary>
            public int CKT_SetDeviceTime(int Sno, byte Hour, byte Minute, byte Second)
            {
                return CKT_AV_Old_interop.CKT_SetDeviceTime(Sno, Hour, Minute, Second);
            }

            /// <summary>
            /// Second is forwarded as a plain int; zero or negative values are not rejected here.
            /// </summary>
            public int CKT_SetDoor(int Sno, int Second)
            {
                return CKT_AV_Old_interop.CKT_SetDoor(Sno, Second);
            }

            public int CKT_SetDoorAlarmDelay(int Sno, int Second)
            {
                return CKT_AV_Old_interop.CKT_SetDoorAlarmDelay(Sno, Second);
            }

            public int CKT_SetFixWGHead(int Sno, int WGHead)
            {
                return CKT_AV_Old_interop.CKT_SetFixWGHead(Sno, WGHead);
            }

            // 只有ZK3000/N3000A支持此功能
            public int CKT_SetGPRS(int Sno, ref CKT_AV.GPRSinfo gpsi)
            {
                return CKT_AV_Old_interop.CKT_SetGPRS(Sno, ref gpsi);
            }

            /// <summary>
            /// grp is sent as an int array at index ord, mirroring CKT_GetGroup.
            /// </summary>
            public int CKT_SetGroup(int Sno, int ord, int[] grp)
            {
                return CKT_AV_Old_interop.CKT_SetGroup(Sno, ord, grp);
            }

            /// <summary>
            /// ring goes by ref. Its counterpart CKT_GetHitRingInfo fills a raw buffer instead.
            /// </summary>
            public int CKT_SetHitRingInfo(int Sno, int ord, ref CKT_AV.RINGTIME ring)
            {
                return CKT_AV_Old_interop.CKT_SetHitRingInfo(Sno, ord, ref ring);
            }

            public int CKT_SetKQState(int Sno, ref CKT_AV.CKT_KQState kqs)
            {
                return CKT_AV_Old_interop.CKT_SetKQState(Sno, ref kqs);
            }

            public int CKT_SetNetTimeouts(int LTime)
            {
                return CKT_AV_Old_interop.CKT_SetNetTimeouts(LTime);
            }

            /// <summary>
            /// RealMode is a raw int; which values are accepted is decided by the native side.
            /// </summary>
            public int CKT_SetRealtimeMode(int Sno, int RealMode)
            {
                return CKT_AV_Old_interop.CKT_SetRealtimeMode(Sno, RealMode);
            }

            public int CKT_SetRepeatKQ(int Sno, int time)
            {
                return CKT_AV_Old_interop.CKT_SetRepeatKQ(Sno, time);
            }

            public int CKT_SetRingAllow(int Sno, int type)
            {
                return CKT_AV_Old_interop.CKT_SetRingAllow(Sno, type);
            }

            public int CKT_SetSleepTime(int Sno, int min)
            {
                return CKT_AV_Old_interop.CKT_SetSleepTime(Sno, min);
            }

            public int CKT_SetSpeakerVolume(int Sno, int Volume)
            {
                return CKT_AV_New_interop.CKT_SetSpeakerVolume(Sno, Volume);
            }

            /// <summary>
            /// sc is a byte array at index ord, mirroring CKT_GetStateChangeInfo.
            /// </summary>
            public int CKT_SetStateChangeInfo(int Sno, int ord, byte[] sc)
            {
                return CKT_AV_Old_interop.CKT_SetStateChangeInfo(Sno, ord, sc);
            }

            /// <summary>
            /// ts is a managed TIMESECT array, marshalled according to the interop declaration.
            /// </summary>
            public int CKT_SetTimeSection(int Sno, int ord, CKT_AV.TIMESECT[] ts)
            {
                return CKT_AV_Old_interop.CKT_SetTimeSection(Sno, ord, ts);
            }

            public int CKT_SetWG(int Sno, int WGMode)
            {
                return CKT_AV_Old_interop.CKT_SetWG(Sno, WGMode);
            }

            // 设置 wifi ，只有ZK3000/N3000A 支持此功能
            public int CKT_SetWifiInfo(int Sno, ref CKT_AV.WifiInfo wi)
            {
                return CKT_AV_Old_interop.CKT_SetWifiInfo(Sno, ref wi);
            }

            public int CKT_SetWorkCode(int Sno, int Mode)
            {
                return CKT_AV_Old_interop.CKT_SetWorkCode(Sno, Mode);
            }

            /// <summary>
            /// Void, so failure to unregister cannot be reported here.
            /// </summary>
            public void CKT_UnregisterSnoNet(int Sno)
            {
                CKT_AV_Old_interop.CKT_UnregisterSnoNet(Sno);
            }

            // 将升级文件上传到设备，并且ATS-W01V2设备后续自动升级
            public int CKT_UploadFile(int Sno, ref CKT_AV.UploadFile uf)
            {
                // uf goes by ref, so any fields the callee fills are visible to the caller
                // afterwards.
                return CKT_AV_Old_interop.CKT_UploadFile(Sno, ref uf);
            }

            // 查看升级文件信息
            public int CKT_VerifyFirmware(int Sno, ref CKT_AV.VerifyFirmware vf)
            {
                // vf is filled through ref with what the callee reports.
                return CKT_AV_Old_interop.CKT_VerifyFirmware(Sno, ref vf);
            }

            /// <summary>
            /// Parameters come in the order sno, port, Addr, which differs from CKT_RegisterNet's
            /// Sno, Addr.
            /// </summary>
            public int CKT_RegisterNetWithPort(int sno, int port, string Addr)
            {
                return CKT_AV_Old_interop.CKT_RegisterNetWithPort(sno, port, Addr);
            }

            /// <summary>
            /// username and userpass are forwarded as plain strings alongside Addr.
            /// </summary>
            public int CKT_RegisterNet_Login(int Sno, string Addr, string username, string userpass)
            {
                return CKT_AV_Old_interop.CKT_RegisterNet_Login(Sno, Addr, username, userpass);
            }

            /// <summary>
            /// Combines the explicit port of CKT_RegisterNetWithPort with the login strings of
            /// CKT_RegisterNet_Login.
            /// </summary>
            public int CKT_RegisterNetWithPort_Login(int sno, int port, string Addr, string username, string userpass)
            {
                return CKT_AV_Old_interop.CKT_RegisterNetWithPort_Login(sno, port, Addr, username, userpass);
            }
        }
    }
}
