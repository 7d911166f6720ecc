// Stand-in for the Anviz CKT terminal SDK's two native libraries (new and old terminal families)
// and their static interop classes CKT_AV_New_interop and CKT_AV_Old_interop, which cannot be had.
// The members are those of the project's IAVInterop (CKT_AV_New and CKT_AV_Old forward every
// member here). Each family drives one simulated terminal kept in memory, reached as
// CKT_AV_New_interop.Simulator or CKT_AV_Old_interop.Simulator; a test fills its lists or calls
// Reset(). Return codes: 1 = done, 0 = failed or terminal not reached; CKT_DeletePersonInfo gives
// -1 for an unknown person; the progress calls give 2 while more batches follow and 1 with the
// last. "Addresses" handed out as int (lists, templates) are handles into this stand-in's own
// memory table: RtlMoveMemory copies from them and CKT_FreeMemory releases them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

public sealed class CKT_AV_New_interop : CktInterop<CKT_AV_New_interop>
{
    private CKT_AV_New_interop() { }
}

public sealed class CKT_AV_Old_interop : CktInterop<CKT_AV_Old_interop>
{
    private CKT_AV_Old_interop() { }
}

/// <summary>
/// The calls shared by both families. Every static member here, the simulated terminal
/// included, exists once per family (TFamily).
/// </summary>
public abstract class CktInterop<TFamily> where TFamily : CktInterop<TFamily>
{
    public static readonly CktSimulatedTerminal Simulator = new CktSimulatedTerminal();

    private const int BatchSize = 50;
    private static readonly HashSet<int> registered = new HashSet<int>();
    private static readonly Dictionary<int, byte[]> memory = new Dictionary<int, byte[]>();
    private static int nextAddress = 0x10000;
    private static readonly Dictionary<int, LongRun> longRuns = new Dictionary<int, LongRun>();
    private static int nextLongRun = 1;

    private class LongRun
    {
        public IList Items;
        public int Pos;
    }

    private static CktSimulatedTerminal S { get { return Simulator; } }

    /// <summary>
    /// A terminal number is reached once registered; a terminal registered as 0 (USB or serial)
    /// answers to any number.
    /// </summary>
    private static bool On(int Sno)
    {
        return S.Online && (registered.Contains(Sno) || registered.Contains(0));
    }

    #region memory table

    private static int Alloc(byte[] data)
    {
        if (data.Length == 0) return 0;
        int address = nextAddress;
        memory[address] = data;
        nextAddress += (data.Length + 31) / 16 * 16;
        return address;
    }

    private static int AllocAll<T>(IEnumerable<T> items)
    {
        return Alloc(items.SelectMany(ToBytes).ToArray());
    }

    private static byte[] ToBytes<T>(T value)
    {
        int size = Marshal.SizeOf(typeof(T));
        IntPtr p = Marshal.AllocHGlobal(size);
        try
        {
            Marshal.Copy(new byte[size], 0, p, size);
            Marshal.StructureToPtr(value, p, false);
            byte[] bytes = new byte[size];
            Marshal.Copy(p, bytes, 0, size);
            return bytes;
        }
        finally
        {
            Marshal.FreeHGlobal(p);
        }
    }

    /// <summary>The bytes at Source..Source+Length, or null when they are not in one live block.</summary>
    private static byte[] Read(int Source, int Length)
    {
        foreach (KeyValuePair<int, byte[]> block in memory)
        {
            if (Source >= block.Key && Length >= 0 && Source + Length <= block.Key + block.Value.Length)
            {
                byte[] bytes = new byte[Length];
                Array.Copy(block.Value, Source - block.Key, bytes, 0, Length);
                return bytes;
            }
        }
        return null;
    }

    private static bool MoveInto<T>(ref T Destination, int Source, int Length)
    {
        byte[] current = ToBytes(Destination);
        byte[] bytes = Length <= current.Length ? Read(Source, Length) : null;
        if (bytes == null) return false;
        Array.Copy(bytes, current, Length);
        IntPtr p = Marshal.AllocHGlobal(current.Length);
        try
        {
            Marshal.Copy(current, 0, p, current.Length);
            Destination = (T)Marshal.PtrToStructure(p, typeof(T));
        }
        finally
        {
            Marshal.FreeHGlobal(p);
        }
        return true;
    }

    /// <summary>
    /// In this stub, Source is a handle into the memory table above, not a real address, and the
    /// destination is rebuilt from its marshalled bytes. If Length is larger than the destination's
    /// marshalled size, or the range is not inside one live block, nothing is copied and the call
    /// returns false. The Windows kernel32 RtlMoveMemory, by contrast, copies from any raw address
    /// without checks and returns nothing.
    /// </summary>
    public static bool RtlMoveMemory(ref CKT_AV.CLOCKINGRECORD Destination, int Source, int Length)
    {
        return MoveInto(ref Destination, Source, Length);
    }

    public static bool RtlMoveMemory(ref CKT_AV.PERSONINFO Destination, int Source, int Length)
    {
        return MoveInto(ref Destination, Source, Length);
    }

    public static bool RtlMoveMemory(ref CKT_AV.PERSONINFOEX Destination, int Source, int Length)
    {
        return MoveInto(ref Destination, Source, Length);
    }

    public static bool RtlMoveMemory(ref int Destination, int Source, int Length)
    {
        return MoveInto(ref Destination, Source, Length);
    }

    /// <summary>
    /// As with the overloads above, this stub copies only from a live block of its own table. It
    /// returns false when Length exceeds the array's length or the range is not stored, whereas the
    /// Windows RtlMoveMemory copies raw memory unchecked and returns nothing.
    /// </summary>
    public static bool RtlMoveMemory(byte[] Destination, int Source, int Length)
    {
        byte[] bytes = Length <= Destination.Length ? Read(Source, Length) : null;
        if (bytes == null) return false;
        Array.Copy(bytes, Destination, Length);
        return true;
    }

    public static int CKT_FreeMemory(int address)
    {
        return memory.Remove(address) ? 1 : 0;
    }

    public static void GetLocalTime(ref CKT_AV.SYSTEMTIME lpSystemTime)
    {
        DateTime now = DateTime.Now;
        lpSystemTime.wYear = (ushort)now.Year;
        lpSystemTime.wMonth = (ushort)now.Month;
        lpSystemTime.wDayOfWeek = (ushort)now.DayOfWeek;
        lpSystemTime.wDay = (ushort)now.Day;
        lpSystemTime.wHour = (ushort)now.Hour;
        lpSystemTime.wMinute = (ushort)now.Minute;
        lpSystemTime.wSecond = (ushort)now.Second;
        lpSystemTime.wMilliseconds = (ushort)now.Millisecond;
    }

    #endregion

    #region connection

    private static int Register(int Sno, bool reachable)
    {
        if (!S.Online || !reachable || (Sno != 0 && Sno != S.DeviceNumber)) return 0;
        registered.Add(Sno);
        return 1;
    }

    private static bool NetReachable(int port, string Addr)
    {
        return (S.Address == null || S.Address == Addr) && (S.Port == 0 || S.Port == port);
    }

    private static bool LoginAccepted(string username, string userpass)
    {
        return S.LoginName == null || (S.LoginName == username && S.LoginPassword == userpass);
    }

    public static int CKT_RegisterSno(int Sno, int ComPort)
    {
        return Register(Sno, true);
    }

    public static int CKT_RegisterUSB(int Sno, int Index)
    {
        return Register(Sno, true);
    }

    public static int CKT_RegisterNet(int Sno, string Addr)
    {
        return Register(Sno, NetReachable(S.Port, Addr) && LoginAccepted(null, null));
    }

    public static int CKT_RegisterNet_Login(int Sno, string Addr, string username, string userpass)
    {
        return Register(Sno, NetReachable(S.Port, Addr) && LoginAccepted(username, userpass));
    }

    public static int CKT_RegisterNetWithPort(int sno, int port, string Addr)
    {
        return Register(sno, NetReachable(port, Addr) && LoginAccepted(null, null));
    }

    public static int CKT_RegisterNetWithPort_Login(int sno, int port, string Addr, string username, string userpass)
    {
        return Register(sno, NetReachable(port, Addr) && LoginAccepted(username, userpass));
    }

    public static void CKT_UnregisterSnoNet(int Sno)
    {
        registered.Remove(Sno);
    }

    public static void CKT_Disconnect()
    {
        registered.Clear();
    }

    public static int CKT_ModifyDeviceSno(int Sno, int num)
    {
        if (!On(Sno)) return 0;
        S.DeviceNumber = num;
        if (registered.Remove(Sno) && Sno != 0) registered.Add(num);
        return 1;
    }

    /// <summary>Fills ppSno with the registered terminal numbers and returns how many there are.</summary>
    public static int CKT_ReportConnections(ref int ppSno)
    {
        ppSno = AllocAll(registered.OrderBy(n => n));
        return registered.Count;
    }

    // The listening daemons of the native library have nothing to do here.
    public static int CKT_NetDaemon()
    {
        return 1;
    }

    public static int CKT_ComDaemon()
    {
        return 1;
    }

    public static int CKT_SetNetTimeouts(int LTime)
    {
        return Store("NetTimeouts", LTime);
    }

    public static int CKT_SetComTimeouts(int LTime)
    {
        return Store("ComTimeouts", LTime);
    }

    public static int CKT_ChangeConnectionMode(int Mode)
    {
        return Store("ConnectionMode", Mode);
    }

    /// <summary>A restart: the terminal drops its registration and closes the door.</summary>
    public static int CKT_ResetDevice(int Sno)
    {
        if (!On(Sno)) return 0;
        registered.Remove(Sno);
        S.DoorOpenUntil = DateTime.MinValue;
        return 1;
    }

    #endregion

    #region device information and clock

    public static int CKT_GetCounts(int Sno, ref int pPersonCount, ref int pFPCount, ref int pClockingsCount)
    {
        if (!On(Sno)) return 0;
        pPersonCount = S.Persons.Count;
        pFPCount = S.Templates.Count(t => t.Data != null);
        pClockingsCount = S.Records.Count;
        return 1;
    }

    private static int PackText(string text, int start)
    {
        int value = 0;
        for (int i = 0; i < 4; i++)
        {
            char c = start + i < text.Length ? text[start + i] : ' ';
            value |= (byte)c << (8 * i);
        }
        return value;
    }

    public static int CKT_GetDeviceInfo(int Sno, ref CKT_AV.DEVICEINFO devinfo)
    {
        if (!On(Sno)) return 0;
        devinfo.MajorVersion = PackText(S.Firmware, 0);
        devinfo.MinorVersion = PackText(S.Firmware, 4);
        return 1;
    }

    public static int CKT_GetDeviceInfoEx(int Sno, ref CKT_AV.DEVICEINFO devinfo)
    {
        return CKT_GetDeviceInfo(Sno, ref devinfo);
    }

    /// <summary>The terminal's serial number, padded with spaces to the buffer's length.</summary>
    public static int CKT_GetMachineNumber(int Sno, byte[] MMID)
    {
        if (!On(Sno)) return 0;
        byte[] text = Encoding.ASCII.GetBytes(S.SerialNumber.PadRight(MMID.Length));
        Array.Copy(text, MMID, MMID.Length);
        return 1;
    }

    public static int CKT_GetDeviceCode(int Sno, byte[] code)
    {
        return On(Sno) ? LoadBytes("DeviceCode", code) : 0;
    }

    public static int CKT_GetFactoryInfoCode(int Sno, byte[] code)
    {
        return On(Sno) ? LoadBytes("FactoryInfoCode", code) : 0;
    }

    public static int CKT_GetDeviceClock(int Sno, ref CKT_AV.DATETIMEINFO pDateTimeInfo)
    {
        if (!On(Sno)) return 0;
        DateTime t = S.Clock;
        pDateTimeInfo.Year = (ushort)t.Year;
        pDateTimeInfo.Month = (byte)t.Month;
        pDateTimeInfo.Day = (byte)t.Day;
        pDateTimeInfo.Hour = (byte)t.Hour;
        pDateTimeInfo.Minute = (byte)t.Minute;
        pDateTimeInfo.Second = (byte)t.Second;
        return 1;
    }

    private static int SetClock(int Sno, int year, int month, int day, int hour, int minute, int second)
    {
        if (!On(Sno)) return 0;
        try
        {
            S.Clock = new DateTime(year, month, day, hour, minute, second);
            return 1;
        }
        catch (ArgumentOutOfRangeException)
        {
            return 0;
        }
    }

    public static int CKT_SetDeviceClock(int Sno, ref CKT_AV.DATETIMEINFO pDateTimeInfo)
    {
        return SetClock(Sno, pDateTimeInfo.Year, pDateTimeInfo.Month, pDateTimeInfo.Day, pDateTimeInfo.Hour, pDateTimeInfo.Minute, pDateTimeInfo.Second);
    }

    /// <summary>Changes the date and keeps the terminal's time of day.</summary>
    public static int CKT_SetDeviceDate(int Sno, ushort Year, byte Month, byte Day)
    {
        DateTime t = S.Clock;
        return SetClock(Sno, Year, Month, Day, t.Hour, t.Minute, t.Second);
    }

    /// <summary>Changes the time of day and keeps the terminal's date.</summary>
    public static int CKT_SetDeviceTime(int Sno, byte Hour, byte Minute, byte Second)
    {
        DateTime t = S.Clock;
        return SetClock(Sno, t.Year, t.Month, t.Day, Hour, Minute, Second);
    }

    public static int CKT_GetDeviceNetInfo(int Sno, ref CKT_AV.NETINFO pNetInfo)
    {
        if (!On(Sno)) return 0;
        pNetInfo.IP = (byte[])S.Net.IP.Clone();
        pNetInfo.Mask = (byte[])S.Net.Mask.Clone();
        pNetInfo.Gateway = (byte[])S.Net.Gateway.Clone();
        pNetInfo.ServerIP = (byte[])S.Net.ServerIP.Clone();
        pNetInfo.MAC = (byte[])S.Net.MAC.Clone();
        pNetInfo.Port = S.Net.Port;
        return 1;
    }

    private static int SetNetBytes(int Sno, byte[] source, byte[] target)
    {
        if (!On(Sno) || source == null || source.Length < target.Length) return 0;
        Array.Copy(source, target, target.Length);
        return 1;
    }

    public static int CKT_SetDeviceIPAddr(int Sno, byte[] IP)
    {
        return SetNetBytes(Sno, IP, S.Net.IP);
    }

    public static int CKT_SetDeviceMask(int Sno, byte[] Mask)
    {
        return SetNetBytes(Sno, Mask, S.Net.Mask);
    }

    public static int CKT_SetDeviceGateway(int Sno, byte[] Gate)
    {
        return SetNetBytes(Sno, Gate, S.Net.Gateway);
    }

    public static int CKT_SetDeviceServerIPAddr(int Sno, byte[] Svr)
    {
        return SetNetBytes(Sno, Svr, S.Net.ServerIP);
    }

    public static int CKT_SetDeviceMAC(int Sno, byte[] MAC)
    {
        return SetNetBytes(Sno, MAC, S.Net.MAC);
    }

    public static int CKT_SetDevicePort(int Sno, int Pno)
    {
        if (!On(Sno)) return 0;
        S.Net.Port = Pno;
        return 1;
    }

    #endregion

    #region settings kept as they are given

    private static int Store(string key, object value)
    {
        S.Settings[key] = value;
        return 1;
    }

    private static int Set(int Sno, string key, object value)
    {
        return On(Sno) ? Store(key, value) : 0;
    }

    private static int Load<T>(int Sno, string key, ref T value)
    {
        if (!On(Sno) || !S.Settings.TryGetValue(key, out object stored) || !(stored is T)) return 0;
        value = (T)stored;
        return 1;
    }

    private static int LoadBytes(string key, byte[] target)
    {
        if (!S.Settings.TryGetValue(key, out object stored) || !(stored is byte[] bytes) || target == null) return 0;
        Array.Copy(bytes, target, Math.Min(bytes.Length, target.Length));
        return 1;
    }

    public static int CKT_SetSleepTime(int Sno, int min) { return Set(Sno, "SleepTime", min); }
    public static int CKT_SetDefaultAuth(int Sno, int Auth) { return Set(Sno, "DefaultAuth", Auth); }
    public static int CKT_SetDefaultVerify(int Sno, int val) { return Set(Sno, "DefaultVerify", val); }
    public static int CKT_SetSpeakerVolume(int Sno, int Volume) { return Set(Sno, "SpeakerVolume", Volume); }
    public static int CKT_SetDeviceAdminPassword(int Sno, string Password) { return Set(Sno, "AdminPassword", Password); }
    public static int CKT_SetRealtimeMode(int Sno, int RealMode) { return Set(Sno, "RealtimeMode", RealMode); }
    public static int CKT_SetFixWGHead(int Sno, int WGHead) { return Set(Sno, "FixWGHead", WGHead); }
    public static int CKT_SetWG(int Sno, int WGMode) { return Set(Sno, "WG", WGMode); }
    public static int CKT_SetRingAllow(int Sno, int type) { return Set(Sno, "RingAllow", type); }
    public static int CKT_SetRepeatKQ(int Sno, int time) { return Set(Sno, "RepeatKQ", time); }
    public static int CKT_SetAutoUpdate(int Sno, int AutoUpdate) { return Set(Sno, "AutoUpdate", AutoUpdate); }
    public static int CKT_SetDeviceMode(int Sno, int Mode) { return Set(Sno, "DeviceMode", Mode); }
    public static int CKT_SetWorkCode(int Sno, int Mode) { return Set(Sno, "WorkCode", Mode); }
    public static int CKT_SetDateTimeFormat(int Sno, int dateF, int timeF) { return Set(Sno, "DateTimeFormat", new[] { dateF, timeF }); }
    public static int CKT_SetComparePrecision(int Sno, int bdjd) { return Set(Sno, "ComparePrecision", bdjd); }
    public static int CKT_SetComparePrecisionEx(int Sno, int bdjd11, int bdjd1n) { return Set(Sno, "ComparePrecisionEx", new[] { bdjd11, bdjd1n }); }
    public static int CKT_SetDoorAlarmDelay(int Sno, int Second) { return Set(Sno, "DoorAlarmDelay", Second); }
    public static int CKT_RemoteSetDevice(int Sno) { return Set(Sno, "RemoteSet", true); }

    public static int CKT_GetDaylightSavingTime(int Sno, byte[] dst) { return On(Sno) ? LoadBytes("DaylightSavingTime", dst) : 0; }
    public static int CKT_SetDaylightSavingTime(int Sno, byte[] dst) { return Set(Sno, "DaylightSavingTime", (byte[])dst.Clone()); }
    public static int CKT_GetStateChangeInfo(int Sno, int ord, byte[] sc) { return On(Sno) ? LoadBytes("StateChange" + ord, sc) : 0; }
    public static int CKT_SetStateChangeInfo(int Sno, int ord, byte[] sc) { return Set(Sno, "StateChange" + ord, (byte[])sc.Clone()); }
    public static int CKT_GetKQState(int Sno, ref CKT_AV.CKT_KQState kqs) { return Load(Sno, "KQState", ref kqs); }
    public static int CKT_SetKQState(int Sno, ref CKT_AV.CKT_KQState kqs) { return Set(Sno, "KQState", kqs); }
    public static int CKT_GetGPRS(int Sno, ref CKT_AV.GPRSinfo gpsi) { return Load(Sno, "GPRS", ref gpsi); }
    public static int CKT_SetGPRS(int Sno, ref CKT_AV.GPRSinfo gpsi) { return Set(Sno, "GPRS", gpsi); }
    public static int CKT_GetWifiInfo(int Sno, ref CKT_AV.WifiInfo wi) { return Load(Sno, "Wifi", ref wi); }
    public static int CKT_SetWifiInfo(int Sno, ref CKT_AV.WifiInfo wi) { return Set(Sno, "Wifi", wi); }

    public static int CKT_GetGroup(int Sno, int ord, int[] grp)
    {
        int[] stored = null;
        if (Load(Sno, "Group" + ord, ref stored) == 0) return 0;
        Array.Copy(stored, grp, Math.Min(stored.Length, grp.Length));
        return 1;
    }

    public static int CKT_SetGroup(int Sno, int ord, int[] grp)
    {
        return Set(Sno, "Group" + ord, (int[])grp.Clone());
    }

    /// <summary>Writes the seven sections stored for ord at ts.</summary>
    public static int CKT_GetTimeSection(int Sno, int ord, IntPtr ts)
    {
        CKT_AV.TIMESECT[] stored = null;
        if (Load(Sno, "TimeSection" + ord, ref stored) == 0 || ts == IntPtr.Zero) return 0;
        byte[] bytes = stored.SelectMany(ToBytes).ToArray();
        Marshal.Copy(bytes, 0, ts, bytes.Length);
        return 1;
    }

    public static int CKT_SetTimeSection(int Sno, int ord, CKT_AV.TIMESECT[] ts)
    {
        if (ts == null || ts.Length < 7) return 0;
        return Set(Sno, "TimeSection" + ord, ts.Take(7).ToArray());
    }

    /// <summary>Writes every stored ring time at hri, in order, and returns how many.</summary>
    public static int CKT_GetHitRingInfo(int Sno, IntPtr hri)
    {
        if (!On(Sno) || hri == IntPtr.Zero) return 0;
        byte[] bytes = S.Rings.OrderBy(r => r.Key).SelectMany(r => ToBytes(r.Value)).ToArray();
        Marshal.Copy(bytes, 0, hri, bytes.Length);
        return S.Rings.Count;
    }

    public static int CKT_SetHitRingInfo(int Sno, int ord, ref CKT_AV.RINGTIME ring)
    {
        if (!On(Sno)) return 0;
        S.Rings[ord] = ring;
        return 1;
    }

    #endregion

    #region messages

    public static int CKT_AddMessage(int Sno, ref CKT_AV.CKT_MessageInfo msg)
    {
        if (!On(Sno)) return 0;
        S.Messages.Add(msg);
        return 1;
    }

    public static int CKT_GetMessageByIndex(int Sno, int idx, ref CKT_AV.CKT_MessageInfo msg)
    {
        if (!On(Sno) || idx < 0 || idx >= S.Messages.Count) return 0;
        msg = S.Messages[idx];
        return 1;
    }

    /// <summary>Writes every message at mh, in order, and returns how many.</summary>
    public static int CKT_GetAllMessageHead(int Sno, IntPtr mh)
    {
        if (!On(Sno) || mh == IntPtr.Zero) return 0;
        byte[] bytes = S.Messages.SelectMany(ToBytes).ToArray();
        Marshal.Copy(bytes, 0, mh, bytes.Length);
        return S.Messages.Count;
    }

    public static int CKT_DelMessageByIndex(int Sno, int idx)
    {
        if (!On(Sno) || idx < 0 || idx >= S.Messages.Count) return 0;
        S.Messages.RemoveAt(idx);
        return 1;
    }

    #endregion

    #region persons

    private static byte[] Text(string value, int size)
    {
        byte[] bytes = new byte[size];
        byte[] text = Encoding.Default.GetBytes(value ?? "");
        Array.Copy(text, bytes, Math.Min(text.Length, size));
        return bytes;
    }

    private static string Text(byte[] value)
    {
        return value == null ? "" : Encoding.Default.GetString(value).TrimEnd('\0');
    }

    private static int FPMark(int personID)
    {
        return S.Templates.Where(t => t.PersonID == personID && t.Data != null && t.FPID >= 0 && t.FPID < 31).Aggregate(0, (m, t) => m | (1 << t.FPID));
    }

    private static CKT_AV.PERSONINFO ToPersonInfo(CktPerson p)
    {
        return new CKT_AV.PERSONINFO
        {
            PersonID = p.PersonID,
            Name = Text(p.Name, 20),
            Password = Text(p.Password, 8),
            CardNo = p.CardNo,
            Group = p.Group,
            Other = p.Other,
            FPMark = FPMark(p.PersonID)
        };
    }

    private static CKT_AV.PERSONINFOEX ToPersonInfoEx(CktPerson p)
    {
        return new CKT_AV.PERSONINFOEX
        {
            PersonID = p.PersonID,
            Name = Text(p.Name, 64),
            Password = Text(p.Password, 8),
            CardNo = p.CardNo,
            Group = p.Group,
            Other = p.Other,
            FPMark = FPMark(p.PersonID)
        };
    }

    private static int SavePerson(int Sno, int personID, string name, string password, uint cardNo, int group, int other)
    {
        if (!On(Sno) || personID <= 0) return 0;
        CktPerson p = S.Persons.FirstOrDefault(x => x.PersonID == personID);
        if (p == null)
        {
            p = new CktPerson { PersonID = personID };
            S.Persons.Add(p);
        }
        p.Name = name;
        p.Password = password;
        p.CardNo = cardNo;
        p.Group = group;
        p.Other = other;
        return 1;
    }

    public static int CKT_ModifyPersonInfo(int Sno, ref CKT_AV.PERSONINFO person)
    {
        return SavePerson(Sno, person.PersonID, Text(person.Name), Text(person.Password), person.CardNo, person.Group, person.Other);
    }

    public static int CKT_ModifyPersonInfoLongName(int Sno, ref CKT_AV.PERSONINFOEX person)
    {
        return SavePerson(Sno, person.PersonID, Text(person.Name), Text(person.Password), person.CardNo, person.Group, person.Other);
    }

    /// <summary>backupID 0xFF deletes the person with all templates; another value one template.</summary>
    public static int CKT_DeletePersonInfo(int Sno, int PersonID, int backupID)
    {
        if (!On(Sno)) return 0;
        if (backupID == 0xFF)
        {
            if (S.Persons.RemoveAll(p => p.PersonID == PersonID) == 0) return -1;
            S.Templates.RemoveAll(t => t.PersonID == PersonID);
            return 1;
        }
        return S.Templates.RemoveAll(t => t.PersonID == PersonID && t.FPID == backupID) > 0 ? 1 : -1;
    }

    public static int CKT_EraseAllPerson(int Sno)
    {
        if (!On(Sno)) return 0;
        S.Persons.Clear();
        S.Templates.Clear();
        return 1;
    }

    public static int CKT_DeleteAllPersonInfo(int Sno)
    {
        return CKT_EraseAllPerson(Sno);
    }

    public static int CKT_DeleteAdmins(int Sno)
    {
        if (!On(Sno)) return 0;
        foreach (CktPerson p in S.Persons) p.Other = 0;
        return 1;
    }

    /// <summary>All persons at once: ppPersons receives an array of pRecordCount PERSONINFO.</summary>
    public static int CKT_ListPersonInfo(int Sno, ref int pRecordCount, ref int ppPersons)
    {
        if (!On(Sno)) return 0;
        pRecordCount = S.Persons.Count;
        ppPersons = AllocAll(S.Persons.Select(ToPersonInfo));
        return 1;
    }

    private static int StartLongRun(IList items, ref int ppLongRun)
    {
        ppLongRun = nextLongRun++;
        longRuns[ppLongRun] = new LongRun { Items = items };
        return 1;
    }

    public static int CKT_ListPersonInfoEx(int Sno, ref int ppLongRun)
    {
        return On(Sno) ? StartLongRun(S.Persons.ToList(), ref ppLongRun) : 0;
    }

    /// <summary>
    /// Hands out the next batch of a long run: pRecCount the total, pRetCount the batch size,
    /// ppItems the batch's address (0 when empty). 2 while more follow, 1 with the last batch.
    /// </summary>
    private static int Progress<TItem>(int pLongRun, ref int pRecCount, ref int pRetCount, ref int ppItems, Func<TItem, byte[]> toBytes)
    {
        if (!longRuns.TryGetValue(pLongRun, out LongRun run) || !(run.Items is List<TItem> items)) return 0;
        List<TItem> batch = items.Skip(run.Pos).Take(BatchSize).ToList();
        run.Pos += batch.Count;
        pRecCount = items.Count;
        pRetCount = batch.Count;
        ppItems = Alloc(batch.SelectMany(toBytes).ToArray());
        if (batch.FirstOrDefault() is CktRecord)
            foreach (CktRecord r in batch.Cast<CktRecord>()) r.IsNew = false;
        if (run.Pos < items.Count) return 2;
        longRuns.Remove(pLongRun);
        return 1;
    }

    public static int CKT_ListPersonProgress(int pLongRun, ref int pRecCount, ref int pRetCount, ref int ppPersons)
    {
        return Progress<CktPerson>(pLongRun, ref pRecCount, ref pRetCount, ref ppPersons, p => ToBytes(ToPersonInfo(p)));
    }

    /// <summary>As CKT_ListPersonProgress, with PERSONINFOEX records.</summary>
    public static int CKT_ListPersonProgressEx(int pLongRun, ref int pRecCount, ref int pRetCount, ref int ppPersons)
    {
        return Progress<CktPerson>(pLongRun, ref pRecCount, ref pRetCount, ref ppPersons, p => ToBytes(ToPersonInfoEx(p)));
    }

    public static int CKT_ListPersonProgressLongName(int pLongRun, ref int pRecCount, ref int pRetCount, ref int ppPersons)
    {
        return Progress<CktPerson>(pLongRun, ref pRecCount, ref pRetCount, ref ppPersons, p => ToBytes(ToPersonInfoEx(p)));
    }

    #endregion

    #region fingerprint templates

    private static CktTemplate Template(int PersonID, int FPID, bool create)
    {
        CktTemplate t = S.Templates.FirstOrDefault(x => x.PersonID == PersonID && x.FPID == FPID);
        if (t == null && create)
        {
            t = new CktTemplate { PersonID = PersonID, FPID = FPID };
            S.Templates.Add(t);
        }
        return t;
    }

    private static bool PersonExists(int PersonID)
    {
        return S.Persons.Any(p => p.PersonID == PersonID);
    }

    public static int CKT_GetFPTemplate(int Sno, int PersonID, int FPID, ref int pFPData, ref int FPDataLen)
    {
        CktTemplate t = On(Sno) ? Template(PersonID, FPID, false) : null;
        if (t?.Data == null) return 0;
        pFPData = Alloc((byte[])t.Data.Clone());
        FPDataLen = t.Data.Length;
        return 1;
    }

    public static int CKT_PutFPTemplate(int Sno, int PersonID, int FPID, byte[] pFPData, int FPDataLen)
    {
        if (!On(Sno) || !PersonExists(PersonID) || pFPData == null || FPDataLen <= 0 || FPDataLen > pFPData.Length) return 0;
        Template(PersonID, FPID, true).Data = pFPData.Take(FPDataLen).ToArray();
        return 1;
    }

    public static int CKT_GetFPTemplateSaveFile(int Sno, int PersonID, int FPID, string FPDataFilename)
    {
        CktTemplate t = On(Sno) ? Template(PersonID, FPID, false) : null;
        if (t?.Data == null) return 0;
        File.WriteAllBytes(FPDataFilename, t.Data);
        return 1;
    }

    public static int CKT_PutFPTemplateLoadFile(int Sno, int PersonID, int FPID, string FPDataFilename)
    {
        if (!File.Exists(FPDataFilename)) return 0;
        byte[] data = File.ReadAllBytes(FPDataFilename);
        return CKT_PutFPTemplate(Sno, PersonID, FPID, data, data.Length);
    }

    public static int CKT_GetFPRawData(int Sno, int PersonID, int FPID, byte[] FPRawData)
    {
        CktTemplate t = On(Sno) ? Template(PersonID, FPID, false) : null;
        if (t?.RawData == null || FPRawData == null) return 0;
        Array.Copy(t.RawData, FPRawData, Math.Min(t.RawData.Length, FPRawData.Length));
        return 1;
    }

    /// <summary>FPRawData is the first of FPDataLen bytes, as the native call takes a pointer.</summary>
    public static unsafe int CKT_PutFPRawData(int Sno, int PersonID, int FPID, ref byte FPRawData, int FPDataLen)
    {
        if (!On(Sno) || !PersonExists(PersonID) || FPDataLen <= 0) return 0;
        byte[] data = new byte[FPDataLen];
        fixed (byte* p = &FPRawData)
        {
            Marshal.Copy((IntPtr)p, data, 0, FPDataLen);
        }
        Template(PersonID, FPID, true).RawData = data;
        return 1;
    }

    public static int CKT_GetFPRawDataSaveFile(int Sno, int PersonID, int FPID, string FPDataFilename)
    {
        CktTemplate t = On(Sno) ? Template(PersonID, FPID, false) : null;
        if (t?.RawData == null) return 0;
        File.WriteAllBytes(FPDataFilename, t.RawData);
        return 1;
    }

    public static int CKT_PutFPRawDataLoadFile(int Sno, int PersonID, int FPID, string FPDataFilename)
    {
        if (!File.Exists(FPDataFilename)) return 0;
        byte[] data = File.ReadAllBytes(FPDataFilename);
        if (data.Length == 0) return 0;
        return CKT_PutFPRawData(Sno, PersonID, FPID, ref data[0], data.Length);
    }

    #endregion

    #region clocking records

    private static CKT_AV.CLOCKINGRECORD ToClocking(CktRecord r)
    {
        return new CKT_AV.CLOCKINGRECORD
        {
            PersonID = r.PersonID,
            Stat = r.Stat,
            BackupCode = r.BackupCode,
            WorkType = r.WorkType,
            Time = Text(r.Time.ToString("yyyy-MM-dd HH:mm:ss"), 20)
        };
    }

    private static readonly DateTime Epoch = new DateTime(1970, 1, 1);

    /// <summary>userid 0 takes every person; times are seconds since 1970-01-01 on the terminal clock.</summary>
    private static List<CktRecord> RecordsBy(uint userid, uint starttime, uint endtime)
    {
        DateTime from = Epoch.AddSeconds(starttime), to = Epoch.AddSeconds(endtime);
        return S.Records.Where(r => (userid == 0 || r.PersonID == userid) && r.Time >= from && r.Time <= to).ToList();
    }

    public static int CKT_GetClockingRecordEx(int Sno, ref int ppLongRun)
    {
        return On(Sno) ? StartLongRun(S.Records.ToList(), ref ppLongRun) : 0;
    }

    /// <summary>Only the punches not yet handed out by a progress call or the real-time read.</summary>
    public static int CKT_GetClockingNewRecordEx(int Sno, ref int ppLongRun)
    {
        return On(Sno) ? StartLongRun(S.Records.Where(r => r.IsNew).ToList(), ref ppLongRun) : 0;
    }

    public static int CKT_GetClockingRecordBy(int Sno, ref int ppLongRun, uint userid, uint starttime, uint endtime)
    {
        return On(Sno) ? StartLongRun(RecordsBy(userid, starttime, endtime), ref ppLongRun) : 0;
    }

    public static int CKT_GetClockingRecordCountBy(int Sno, uint userid, uint starttime, uint endtime, ref uint cnt)
    {
        if (!On(Sno)) return 0;
        cnt = (uint)RecordsBy(userid, starttime, endtime).Count;
        return 1;
    }

    /// <summary>Batches of CLOCKINGRECORD, returned through ppPersons.</summary>
    public static int CKT_GetClockingRecordProgress(int pLongRun, ref int pRecCount, ref int pRetCount, ref int ppPersons)
    {
        return Progress<CktRecord>(pLongRun, ref pRecCount, ref pRetCount, ref ppPersons, r => ToBytes(ToClocking(r)));
    }

    /// <summary>count 0 clears every punch; a positive count the oldest ones. type is not used.</summary>
    public static int CKT_ClearClockingRecord(int Sno, int type, int count)
    {
        if (!On(Sno)) return 0;
        if (count <= 0)
            S.Records.Clear();
        else
            foreach (CktRecord r in S.Records.OrderBy(r => r.Time).Take(count).ToList()) S.Records.Remove(r);
        return 1;
    }

    /// <summary>
    /// With real-time mode on (CKT_SetRealtimeMode not 0), hands out the new punches as an array
    /// of CLOCKINGRECORD and returns how many.
    /// </summary>
    public static int CKT_ReadRealtimeClocking(ref int ppClockings)
    {
        if (!S.Settings.TryGetValue("RealtimeMode", out object mode) || (int)mode == 0 || registered.Count == 0) return 0;
        List<CktRecord> fresh = S.Records.Where(r => r.IsNew).ToList();
        foreach (CktRecord r in fresh) r.IsNew = false;
        ppClockings = AllocAll(fresh.Select(ToClocking));
        return fresh.Count;
    }

    #endregion

    #region door

    public static int CKT_ForceOpenLock(int Sno)
    {
        if (!On(Sno)) return 0;
        S.DoorOpenings++;
        S.DoorOpenUntil = DateTime.Now.AddSeconds(S.DoorOpenSeconds);
        return 1;
    }

    /// <summary>1 while the door is held open, 0 when closed.</summary>
    public static int CKT_GetDoorState(int Sno, ref int pState)
    {
        if (!On(Sno)) return 0;
        pState = DateTime.Now < S.DoorOpenUntil ? 1 : 0;
        return 1;
    }

    public static int CKT_SetDoor(int Sno, int Second)
    {
        if (!On(Sno) || Second < 0) return 0;
        S.DoorOpenSeconds = Second;
        return 1;
    }

    #endregion

    #region not on the simulated terminal (no camera, no firmware transfer, no sensor enrolment)

    public static int CKT_GetRealTimeImage(int Sno, ref int width, ref int heigh, byte[] data) { return 0; }
    public static int CKT_GetPictureFileHead(int Sno, int param, int reqcount, IntPtr ts, ref int RetCount) { return 0; }
    public static int CKT_GetPictureFile(int Sno, int usrID, string phead, string pfile) { return 0; }
    public static int CKT_DelPictureFile(int Sno, int usrID, string phead, string pfile) { return 0; }
    public static int CKT_VerifyFirmware(int Sno, ref CKT_AV.VerifyFirmware vf) { return 0; }
    public static int CKT_UploadFile(int Sno, ref CKT_AV.UploadFile uf) { return 0; }
    public static int CKT_RegisterFPRawData(int Sno, int userid, byte backcode, byte regcnt) { return 0; }

    #endregion
}

/// <summary>
/// The simulated terminal of one family. Address null and Port 0 accept any address and port;
/// LoginName null accepts any login. Firmware is 8 characters, reported through DEVICEINFO.
/// </summary>
public class CktSimulatedTerminal
{
    public bool Online;
    public string Address;
    public int Port;
    public int DeviceNumber;
    public string LoginName, LoginPassword;
    public string Firmware;
    public string SerialNumber;
    public TimeSpan ClockOffset;
    public int DoorOpenSeconds;
    public DateTime DoorOpenUntil;
    public int DoorOpenings;
    public CKT_AV.NETINFO Net;
    public List<CktPerson> Persons;
    public List<CktTemplate> Templates;
    public List<CktRecord> Records;
    public List<CKT_AV.CKT_MessageInfo> Messages;
    public Dictionary<int, CKT_AV.RINGTIME> Rings;
    /// <summary>Values the Set calls keep for their Get calls, by name.</summary>
    public Dictionary<string, object> Settings;

    public CktSimulatedTerminal()
    {
        Reset();
    }

    /// <summary>The terminal's clock, kept as an offset from the PC's clock.</summary>
    public DateTime Clock
    {
        get { return DateTime.Now + ClockOffset; }
        set { ClockOffset = value - DateTime.Now; }
    }

    public void Reset()
    {
        Online = true;
        Address = null;
        Port = 0;
        DeviceNumber = 1;
        LoginName = LoginPassword = null;
        Firmware = "SIM01.00";
        SerialNumber = "CKTSIM0001";
        ClockOffset = TimeSpan.Zero;
        DoorOpenSeconds = 5;
        DoorOpenUntil = DateTime.MinValue;
        DoorOpenings = 0;
        Net = new CKT_AV.NETINFO { IP = new byte[4], Mask = new byte[4], Gateway = new byte[4], ServerIP = new byte[4], MAC = new byte[6] };
        Persons = new List<CktPerson>();
        Templates = new List<CktTemplate>();
        Records = new List<CktRecord>();
        Messages = new List<CKT_AV.CKT_MessageInfo>();
        Rings = new Dictionary<int, CKT_AV.RINGTIME>();
        Settings = new Dictionary<string, object>();
    }
}

public class CktPerson
{
    public int PersonID;
    public string Name = "";
    public string Password = "";
    /// <summary>0xFFFFFFFF: no card.</summary>
    public uint CardNo = 0xFFFFFFFF;
    public int Group = 1;
    /// <summary>Above 0: administrator.</summary>
    public int Other;
}

/// <summary>Fingerprint FPID of a person: the template and, separately, raw sensor data.</summary>
public class CktTemplate
{
    public int PersonID;
    public int FPID;
    public byte[] Data;
    public byte[] RawData;
}

/// <summary>A punch. IsNew until a download or the real-time read has handed it out.</summary>
public class CktRecord
{
    public int PersonID;
    public DateTime Time;
    public int Stat;
    public int BackupCode;
    public int WorkType;
    public bool IsNew = true;
}
