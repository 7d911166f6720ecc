/*
 * Declares, as an interface, the entry points of a native device library, so callers reach them
 * through whichever class implements it. Most calls take a device number Sno and return an Int32.
 * Bulk reads return unmanaged addresses held in Int32 values, and the RtlMoveMemory overloads copy
 * those into managed structs, ints or byte arrays. Listings can run in two stages: a call such as
 * CKT_ListPersonInfoEx fills a ppLongRun value, and the matching progress call takes it as
 * pLongRun to hand back counts and an address of records. Serial, network and USB registration
 * calls sit alongside the per-device calls.
 */
using System;
using System.Runtime.InteropServices;

namespace CModule.Devices
{
    public interface IAVInterop
    {
        /// <summary>
        /// Source is an address held in an Int32, in the form the list and progress calls fill in.
        /// The copy is a raw block move of Length bytes, so Length must not exceed the size of the
        /// destination struct. The overloads below differ only in the type they write into.
        /// </summary>
        bool RtlMoveMemory([In][Out] ref CKT_AV.CLOCKINGRECORD Destination, int Source, int Length);

        /// <summary>
        /// Writes the local time into the SYSTEMTIME passed by ref, in place.
        /// </summary>
        void GetLocalTime([In][Out] ref CKT_AV.SYSTEMTIME lpSystemTime);

        bool RtlMoveMemory([In][Out] ref CKT_AV.PERSONINFO Destination, int Source, int Length);

        bool RtlMoveMemory([In][Out] ref CKT_AV.PERSONINFOEX Destination, int Source, int Length);
        /// <summary>
        /// With Length 4, this copies one Int32 from the address into Destination.
        /// </summary>
        bool RtlMoveMemory([In][Out] ref int Destination, int Source, int Length);

        /// <summary>
        /// The array overload copies raw bytes and does not resize anything, so the array must
        /// already hold at least Length bytes.
        /// </summary>
        bool RtlMoveMemory(byte[] Destination, int Source, int Length);

        /// <summary>
        /// CLOCKINGRECORD is a struct, so this property returns a copy. Changing a field of the
        /// returned value leaves the stored record unchanged until the whole struct is assigned
        /// back.
        /// </summary>
        CKT_AV.CLOCKINGRECORD clocking { get; set; }

        /// <summary>
        /// The network and serial timeout setters take no Sno, so they are not tied to one device.
        /// </summary>
        System.Int32 CKT_SetNetTimeouts(
            System.Int32 LTime);
        System.Int32 CKT_SetComTimeouts(
            System.Int32 LTime);
        /// <summary>
        /// Takes an address in the same Int32 form that the list and progress calls fill in.
        /// </summary>
        System.Int32 CKT_FreeMemory(
            System.Int32 address);
        /// <summary>
        /// Binds a device number to a COM port. The Register calls below do the same for a network
        /// address (with or without a port and a login) and for a USB index.
        /// </summary>
        System.Int32 CKT_RegisterSno(
            System.Int32 Sno,
            System.Int32 ComPort);
        System.Int32 CKT_RegisterNet(
            System.Int32 Sno,
            System.String Addr);
        System.Int32 CKT_RegisterNet_Login(
            System.Int32 Sno,
            System.String Addr,
            System.String username,
            System.String userpass);
        
        System.Int32 CKT_RegisterNetWithPort(
            System.Int32 sno,
            System.Int32 port,
            System.String Addr);
        System.Int32 CKT_RegisterNetWithPort_Login(
            System.Int32 sno,
            System.Int32 port,
            System.String Addr,
            System.String username,
            System.String userpass);

        System.Int32 CKT_RegisterUSB(
            System.Int32 Sno,
            System.Int32 Index);
        System.Int32 CKT_ModifyDeviceSno(
            System.Int32 Sno,
            System.Int32 num);
        System.Int32 CKT_SetSleepTime(
            System.Int32 Sno,
            System.Int32 min);
        /// <summary>
        /// CKT_UnregisterSnoNet and CKT_Disconnect return void, so their outcome cannot be read
        /// from a return value.
        /// </summary>
        void CKT_UnregisterSnoNet(
            System.Int32 Sno);
        System.Int32 CKT_NetDaemon();
        System.Int32 CKT_ComDaemon();
        void CKT_Disconnect();
        /// <summary>
        /// Fills ppSno with an address rather than an array, so the numbers behind it must be
        /// copied out with RtlMoveMemory.
        /// </summary>
        System.Int32 CKT_ReportConnections(
            ref System.Int32 ppSno);
        /// <summary>
        /// An [Out] byte[] is filled by the native side in a buffer the caller allocates. No length
        /// is passed with it, so the caller must make the buffer large enough.
        /// </summary>
        System.Int32 CKT_GetDeviceCode(
            System.Int32 Sno,
            [Out] byte[] code);
        System.Int32 CKT_GetDeviceNetInfo(
            System.Int32 Sno,
            ref CKT_AV.NETINFO pNetInfo);
        /// <summary>
        /// The IP address, mask, gateway, server address and MAC are passed as raw byte arrays with
        /// no length argument.
        /// </summary>
        System.Int32 CKT_SetDeviceIPAddr(
            System.Int32 Sno,
            System.Byte[] IP);
        System.Int32 CKT_GetDaylightSavingTime(
            System.Int32 Sno,
            [Out] byte[] dst);
        System.Int32 CKT_SetDaylightSavingTime(
            System.Int32 Sno,
            [In] byte[] dst);
        System.Int32 CKT_SetDeviceMask(
            System.Int32 Sno,
            System.Byte[] Mask);
        System.Int32 CKT_SetDeviceGateway(
            System.Int32 Sno,
            System.Byte[] Gate);
        System.Int32 CKT_SetDeviceServerIPAddr(
            System.Int32 Sno,
            System.Byte[] Svr);
        System.Int32 CKT_SetDeviceMAC(
            System.Int32 Sno,
            System.Byte[] MAC);
        System.Int32 CKT_SetDevicePort(
            System.Int32 Sno,
            System.Int32 Pno);
        /// <summary>
        /// The clock is read and set as a whole through DATETIMEINFO by ref. The two setters below
        /// take the date or the time as separate values instead.
        /// </summary>
        System.Int32 CKT_GetDeviceClock(
            System.Int32 Sno,
            ref CKT_AV.DATETIMEINFO pDateTimeInfo);
        System.Int32 CKT_SetDeviceClock(
            System.Int32 Sno,
            ref CKT_AV.DATETIMEINFO pDateTimeInfo);
        System.Int32 CKT_SetDeviceDate(
            System.Int32 Sno,
            System.UInt16 Year,
            System.Byte Month,
            System.Byte Day);
        System.Int32 CKT_SetDeviceTime(
            System.Int32 Sno,
            System.Byte Hour,
            System.Byte Minute,
            System.Byte Second);
        /// <summary>
        /// Returns the template as an unmanaged address in pFPData and its length in FPDataLen. The
        /// bytes are then copied out with the byte[] RtlMoveMemory overload into an array of
        /// FPDataLen bytes.
        /// </summary>
        System.Int32 CKT_GetFPTemplate(
            System.Int32 Sno,
            System.Int32 PersonID,
            System.Int32 FPID,
            ref System.Int32 pFPData,
            ref System.Int32 FPDataLen);
        System.Int32 CKT_GetDoorState(
            System.Int32 Sno,
            ref System.Int32 pState);
        /// <summary>
        /// The array here is marked [In], so it is marshalled to the native side only and nothing
        /// is copied back into it.
        /// </summary>
        System.Int32 CKT_PutFPTemplate(
            System.Int32 Sno,
            System.Int32 PersonID,
            System.Int32 FPID,
            [In] byte[] pFPData,
            System.Int32 FPDataLen);
        /// <summary>
        /// The SaveFile and LoadFile variants pass a file name as an ANSI string (LPStr) instead of
        /// a buffer, so the data moves through that file.
        /// </summary>
        System.Int32 CKT_GetFPTemplateSaveFile(
            System.Int32 Sno,
            System.Int32 PersonID,
            System.Int32 FPID,
            [MarshalAs(UnmanagedType.LPStr)] System.String FPDataFilename);
        System.Int32 CKT_PutFPTemplateLoadFile(
            System.Int32 Sno,
            System.Int32 PersonID,
            System.Int32 FPID,
            [MarshalAs(UnmanagedType.LPStr)] System.String FPDataFilename);
        System.Int32 CKT_GetFPRawData(
            System.Int32 Sno,
            System.Int32 PersonID,
            System.Int32 FPID,
            [Out] byte[] FPRawData);
        /// <summary>
        /// FPRawData is a ref to a single byte, so the native side receives only that byte's
        /// address. A whole buffer is passed through its first element, with its length in
        /// FPDataLen.
        /// </summary>
        System.Int32 CKT_PutFPRawData(
            System.Int32 Sno,
            System.Int32 PersonID,
            System.Int32 FPID,
            ref System.Byte FPRawData,
            System.Int32 FPDataLen);
        System.Int32 CKT_GetFPRawDataSaveFile(
            System.Int32 Sno,
            System.Int32 PersonID,
            System.Int32 FPID,
            [MarshalAs(UnmanagedType.LPStr)] System.String FPDataFilename);
        System.Int32 CKT_PutFPRawDataLoadFile(
            System.Int32 Sno,
            System.Int32 PersonID,
            System.Int32 FPID,
            [MarshalAs(UnmanagedType.LPStr)] System.String FPDataFilename);
        /// <summary>
        /// This one-call listing fills pRecordCount and an address in ppPersons. The records behind
        /// that address are copied out with the PERSONINFO RtlMoveMemory overload.
        /// </summary>
        System.Int32 CKT_ListPersonInfo(
            System.Int32 Sno,
            ref System.Int32 pRecordCount,
            ref System.Int32 ppPersons);
        System.Int32 CKT_ModifyPersonInfo(
            System.Int32 Sno,
            ref CKT_AV.PERSONINFO person);

        /// <summary>
        /// The LongName variant uses PERSONINFOEX, which matches the PERSONINFOEX RtlMoveMemory
        /// overload and CKT_ListPersonProgressLongName.
        /// </summary>
        System.Int32 CKT_ModifyPersonInfoLongName(
            System.Int32 Sno,
            ref CKT_AV.PERSONINFOEX person);
        
        System.Int32 CKT_DeletePersonInfo(
            System.Int32 Sno,
            System.Int32 PersonID,
            System.Int32 backupID);
        System.Int32 CKT_EraseAllPerson(
            System.Int32 Sno);
        /// <summary>
        /// This starts a two-stage listing. The value written to ppLongRun is what the progress
        /// calls below take as pLongRun.
        /// </summary>
        System.Int32 CKT_ListPersonInfoEx(
            System.Int32 Sno,
            ref System.Int32 ppLongRun);
        /// <summary>
        /// The progress call fills pRecCount, pRetCount and an address in ppPersons. The plain, Ex
        /// and LongName variants share one signature, so only the method name chosen decides which
        /// native call runs.
        /// </summary>
        System.Int32 CKT_ListPersonProgress(
            System.Int32 pLongRun,
            ref System.Int32 pRecCount,
            ref System.Int32 pRetCount,
            ref System.Int32 ppPersons);
        System.Int32 CKT_ListPersonProgressEx(
            System.Int32 pLongRun,
            ref System.Int32 pRecCount,
            ref System.Int32 pRetCount,
            ref System.Int32 ppPersons);

        System.Int32 CKT_ListPersonProgressLongName(
            System.Int32 pLongRun,
            ref System.Int32 pRecCount,
            ref System.Int32 pRetCount,
            ref System.Int32 ppPersons);


        System.Int32 CKT_GetCounts(
            System.Int32 Sno,
            ref System.Int32 pPersonCount,
            ref System.Int32 pFPCount,
            ref System.Int32 pClockingsCount);
        /// <summary>
        /// The caller supplies the data buffer, and the call writes width and heigh back by ref.
        /// </summary>
        System.Int32 CKT_GetRealTimeImage(
            System.Int32 Sno,
            ref System.Int32 width,
            ref System.Int32 heigh,
            [Out] byte[] data);
        System.Int32 CKT_ClearClockingRecord(
            System.Int32 Sno,
            System.Int32 type,
            System.Int32 count);
        /// <summary>
        /// Both clocking reads start a two-stage read in ppLongRun. CKT_GetClockingRecordProgress
        /// takes that value and returns an address in its parameter named ppPersons.
        /// </summary>
        System.Int32 CKT_GetClockingRecordEx(
            System.Int32 Sno,
            ref System.Int32 ppLongRun);
        System.Int32 CKT_GetClockingNewRecordEx(
            System.Int32 Sno,
            ref System.Int32 ppLongRun);
        System.Int32 CKT_GetClockingRecordProgress(
            System.Int32 pLongRun,
            ref System.Int32 pRecCount,
            ref System.Int32 pRetCount,
            ref System.Int32 ppPersons);
        System.Int32 CKT_ResetDevice(
            System.Int32 Sno);
        /// <summary>
        /// The plain and Ex device info calls fill the same DEVICEINFO struct by ref.
        /// </summary>
        System.Int32 CKT_GetDeviceInfo(
            System.Int32 Sno,
            ref CKT_AV.DEVICEINFO devinfo);
        System.Int32 CKT_GetDeviceInfoEx(
            System.Int32 Sno,
            ref CKT_AV.DEVICEINFO devinfo);
        System.Int32 CKT_SetDefaultAuth(
            System.Int32 Sno,
            System.Int32 Auth);
        System.Int32 CKT_SetDoor(
            System.Int32 Sno,
            System.Int32 Second);
        System.Int32 CKT_SetDefaultVerify(
            System.Int32 Sno,
            System.Int32 val);
        System.Int32 CKT_SetSpeakerVolume(
            System.Int32 Sno,
            System.Int32 Volume);
        /// <summary>
        /// The admin password is sent as an ANSI string.
        /// </summary>
        System.Int32 CKT_SetDeviceAdminPassword(
            System.Int32 Sno,
            [MarshalAs(UnmanagedType.LPStr)] System.String Password);
        System.Int32 CKT_SetRealtimeMode(
            System.Int32 Sno,
            System.Int32 RealMode);
        System.Int32 CKT_SetFixWGHead(
            System.Int32 Sno,
            System.Int32 WGHead);
        System.Int32 CKT_SetWG(
            System.Int32 Sno,
            System.Int32 WGMode);
        System.Int32 CKT_SetRingAllow(
            System.Int32 Sno,
            System.Int32 type);
        System.Int32 CKT_SetRepeatKQ(
            System.Int32 Sno,
            System.Int32 time);
        System.Int32 CKT_SetAutoUpdate(
            System.Int32 Sno,
            System.Int32 AutoUpdate);
        System.Int32 CKT_ForceOpenLock(
            System.Int32 Sno);
        /// <summary>
        /// Takes no Sno and returns an address in ppClockings rather than records.
        /// </summary>
        System.Int32 CKT_ReadRealtimeClocking(
             ref System.Int32 ppClockings);
        /// <summary>
        /// ts is a raw pointer, so the caller allocates the unmanaged block, reads the result back
        /// from it and frees it afterwards.
        /// </summary>
        System.Int32 CKT_GetTimeSection(
            System.Int32 Sno,
            System.Int32 ord,
            System.IntPtr ts);
        /// <summary>
        /// The TIMESECT array is marshalled as a native array of structs, declared with SizeConst =
        /// 7.
        /// </summary>
        System.Int32 CKT_SetTimeSection(
            System.Int32 Sno,
            System.Int32 ord,
            [MarshalAs(UnmanagedType.LPArray, ArraySubType = UnmanagedType.ByValArray, SizeConst = 7)] CKT_AV.TIMESECT[] ts);
        /// <summary>
        /// Writes into the caller-owned unmanaged block at ts and sets RetCount by ref. The caller
        /// sizes the block and frees it.
        /// </summary>
        System.Int32 CKT_GetPictureFileHead(
            System.Int32 Sno,
            System.Int32 param,
            System.Int32 reqcount,
            IntPtr ts,
            ref System.Int32 RetCount);
        /// <summary>
        /// Both picture file calls pass phead and pfile as ANSI strings, for input only.
        /// </summary>
        System.Int32 CKT_GetPictureFile(
            [System.Runtime.InteropServices.In] System.Int32 Sno,
            [System.Runtime.InteropServices.In] System.Int32 usrID,
            [System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)] string phead,
            [System.Runtime.InteropServices.In, System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)] string pfile);


        System.Int32 CKT_DelPictureFile(
            System.Int32 Sno,
            System.Int32 usrID,
            [MarshalAs(UnmanagedType.LPStr)] System.String phead,
            [MarshalAs(UnmanagedType.LPStr)] System.String pfile);
        System.Int32 CKT_GetStateChangeInfo(
            System.Int32 Sno,
            System.Int32 ord,
            [Out] byte[] sc);
        System.Int32 CKT_SetStateChangeInfo(
            System.Int32 Sno,
            System.Int32 ord,
            [In] byte[] sc);
        /// <summary>
        /// Groups are read and written as Int32 arrays. As with the byte buffers, no length is
        /// passed, so the caller sizes the array.
        /// </summary>
        System.Int32 CKT_GetGroup(
            System.Int32 Sno,
            System.Int32 ord,
            [Out] System.Int32[] grp);
        System.Int32 CKT_GetFactoryInfoCode(
            System.Int32 Sno,
            [Out] byte[] code);
        System.Int32 CKT_SetGroup(
            System.Int32 Sno,
            System.Int32 ord,
            [In] System.Int32[] grp);
        /// <summary>
        /// Reading ring info writes to an unmanaged block, while setting it takes a single RINGTIME
        /// by ref together with an ord index.
        /// </summary>
        System.Int32 CKT_GetHitRingInfo(
            System.Int32 Sno,
            System.IntPtr hri);
        System.Int32 CKT_SetHitRingInfo(
            System.Int32 Sno,
            System.Int32 ord,
            ref CKT_AV.RINGTIME ring);
        /// <summary>
        /// A message is read and added through the same CKT_MessageInfo struct by ref. Reading and
        /// deleting both address a message by idx.
        /// </summary>
        System.Int32 CKT_GetMessageByIndex(
            System.Int32 Sno,
            System.Int32 idx,
            ref CKT_AV.CKT_MessageInfo msg);
        System.Int32 CKT_AddMessage(
            System.Int32 Sno,
            ref CKT_AV.CKT_MessageInfo msg);
        System.Int32 CKT_GetAllMessageHead(
            System.Int32 Sno,
            System.IntPtr mh);
        System.Int32 CKT_DelMessageByIndex(
            System.Int32 Sno,
            System.Int32 idx);
        System.Int32 CKT_SetDeviceMode(
            System.Int32 Sno,
            System.Int32 Mode);
        /// <summary>
        /// Takes no Sno, so it is not tied to a single device.
        /// </summary>
        System.Int32 CKT_ChangeConnectionMode(
            System.Int32 Mode);
        System.Int32 CKT_SetWorkCode(
            System.Int32 Sno,
            System.Int32 Mode);
        System.Int32 CKT_GetMachineNumber(
            System.Int32 Sno,
            [Out] byte[] MMID);
        /// <summary>
        /// Device state is read and written through the same CKT_KQState struct by ref.
        /// </summary>
        System.Int32 CKT_GetKQState(
            System.Int32 Sno,
            ref CKT_AV.CKT_KQState kqs);
        System.Int32 CKT_SetKQState(
            System.Int32 Sno,
            ref CKT_AV.CKT_KQState kqs);
        System.Int32 CKT_SetDateTimeFormat(
            System.Int32 Sno,
            System.Int32 dateF,
            System.Int32 timeF);
        System.Int32 CKT_DeleteAllPersonInfo(
            System.Int32 Sno);
        /// <summary>
        /// GPRS settings are read and written through the same GPRSinfo struct by ref, and Wi-Fi
        /// settings through WifiInfo below.
        /// </summary>
        System.Int32 CKT_SetGPRS(
            System.Int32 Sno,
            ref CKT_AV.GPRSinfo gpsi);
        System.Int32 CKT_GetGPRS(
            System.Int32 Sno,
            ref CKT_AV.GPRSinfo gpsi);
        System.Int32 CKT_SetComparePrecision(
            System.Int32 Sno,
            System.Int32 bdjd);
        System.Int32 CKT_SetComparePrecisionEx(
            System.Int32 Sno,
            System.Int32 bdjd11,
            System.Int32 bdjd1n);
        System.Int32 CKT_DeleteAdmins(
            System.Int32 Sno);
        System.Int32 CKT_RemoteSetDevice(
            System.Int32 Sno);
        System.Int32 CKT_VerifyFirmware(
            System.Int32 Sno,
            ref CKT_AV.VerifyFirmware vf);
        System.Int32 CKT_UploadFile(
            System.Int32 Sno,
            ref CKT_AV.UploadFile uf);
        System.Int32 CKT_GetWifiInfo(
            System.Int32 Sno,
            ref CKT_AV.WifiInfo wi);
        System.Int32 CKT_SetWifiInfo(
            System.Int32 Sno,
            ref CKT_AV.WifiInfo wi);
        /// <summary>
        /// The count and the fetch take the same userid, starttime and endtime. The fetch starts a
        /// two-stage read in ppLongRun, like CKT_GetClockingRecordEx.
        /// </summary>
        System.Int32 CKT_GetClockingRecordCountBy(
            System.Int32 Sno,
            System.UInt32 userid,
            System.UInt32 starttime,
            System.UInt32 endtime,
            ref System.UInt32 cnt);
        System.Int32 CKT_GetClockingRecordBy(
            System.Int32 Sno,
            ref System.Int32 ppLongRun,
            System.UInt32 userid,
            System.UInt32 starttime,
            System.UInt32 endtime);
        System.Int32 CKT_RegisterFPRawData(
            System.Int32 Sno,
            System.Int32 userid,
            System.Byte backcode,
            System.Byte regcnt);

        System.Int32 CKT_SetDoorAlarmDelay(
            System.Int32 Sno,
            System.Int32 Second);




    }
}
