// Stand-in for the Anviz CChex terminal SDK (the static class AVCom with the CChex_* calls, reply
// structures and helpers, and ccHexAPIret), which cannot be had. Only the members the project's
// code calls (AVCom_Device, devices_shared, IA_Device), written from those calls. The SDK is
// asynchronous: a command returns 1 when sent, and the terminal's answers are queued as messages
// that RunAsyncUpdate picks up by type. Here the answers come from one simulated terminal kept in
// memory, AVCom.Simulator (users, fingerprints, punches, clock, door, time periods, teams,
// configuration); a test fills its lists or calls Reset(). The simulated terminal answers at
// once, so RunAsyncUpdate never waits.
// Formats: employee ids are 5-byte big-endian numbers; names 64 bytes of big-endian UTF-16;
// punch times 4-byte big-endian seconds since 2000-01-02 00:00; work types 3 bytes little-endian.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;

public static class ccHexAPIret
{
    public const int Ret_Success = 1;
}

public static class AVCom
{
    public static readonly AVComSimulatedTerminal Simulator = new AVComSimulatedTerminal();

    public enum MsgType
    {
        CCHEX_RET_DEV_LOGIN_TYPE,
        CCHEX_RET_GET_SN_TYPE,
        CCHEX_RET_DEV_STATUS_TYPE,
        CCHEX_RET_GET_RECORD_INFO_STATUS_TYPE,
        CCHEX_RET_RECORD_INFO_TYPE,
        CCHEX_RET_GET_NEW_RECORD_INFO_TYPE,
        CCHEX_RET_GET_ONE_EMPLOYEE_INFO_TYPE,
        CCHEX_RET_LIST_PERSON_INFO_TYPE,
        CCHEX_RET_ULEMPLOYEE2_INFO_TYPE,
        CCHEX_RET_ULEMPLOYEE2_UNICODE_INFO_TYPE,
        CCHEX_RET_DEL_PERSON_INFO_TYPE,
        CCHEX_RET_DLFINGERPRT_TYPE,
        CCHEX_RET_ULFINGERPRT_TYPE,
        CCHEX_RET_GET_PERIOD_TIME_TYPE,
        CCHEX_RET_SET_PERIOD_TIME_TYPE,
        CCHEX_RET_GET_TEAM_INFO_TYPE,
        CCHEX_RET_SET_TEAM_INFO_TYPE,
        CCHEX_RET_GET_BASIC_CFG_TYPE,
        CCHEX_RET_GET_BASIC_CFG2_TYPE,
        CCHEX_RET_SET_BASIC_CFG2_TYPE
    }

    #region structures

    public struct CCHEX_RET_DEV_LOGIN_STRU
    {
        public int DevIdx;
        public byte[] Version;
    }

    public struct CCHEX_RET_GET_SN_STRU
    {
        public byte[] sn;
    }

    public struct CCHEX_RET_DEV_STATUS_STRU
    {
        public uint EmployeeNum;
        public uint TotalRecNum;
    }

    /// <summary>RecordType 0x00/0x80 entrance, 0x01/0x81 exit, others door.</summary>
    public struct CCHEX_RET_RECORD_INFO_STRU
    {
        public byte[] EmployeeId;
        public byte[] Date;
        public byte BackId;
        public byte RecordType;
        public byte[] WorkType;
    }

    /// <summary>del_count 0 deletes every punch, otherwise the oldest del_count.</summary>
    public struct CCHEX_DEL_RECORD_INFO_STRU
    {
        public byte del_type;
        public uint del_count;
    }

    /// <summary>
    /// password 0xFFFFF: none; card_id all ones in max_card_id digits' width (6: 24 bits, 10: 32
    /// bits): no card; Special 0xC0 administrator, 0x40 user.
    /// </summary>
    public struct CCHEX_RET_PERSON_INFO_STRU
    {
        public byte[] EmployeeId;
        public byte[] EmployeeName;
        public int password;
        public byte password_len;
        public byte max_password;
        public uint card_id;
        public byte max_card_id;
        public byte DepartmentId;
        public byte GroupId;
        public byte Mode;
        public uint Fp_Status;
        public byte Special;
        public byte Rserved1;
        public byte Rserved2;
    }

    /// <summary>operation 0xFF deletes the person with all fingerprints.</summary>
    public struct CCHEX_DEL_PERSON_INFO_STRU
    {
        public byte[] EmployeeId;
        public byte operation;
    }

    /// <summary>Answer to a person upload or delete; Result 0 = done.</summary>
    public struct CCHEX_RET_DEL_EMPLOYEE_INFO_STRU
    {
        public int Result;
        public byte[] EmployeeId;
    }

    /// <summary>Answer to a fingerprint download or upload; Result 0 = done.</summary>
    public struct CCHEX_RET_DLFINGERPRT_STRU
    {
        public int Result;
        public byte[] EmployeeId;
        public byte FpIdx;
        public uint fp_len;
        public byte[] Data;
    }

    public struct CCHEX_RET_COMMON_STRU
    {
        public int Result;
    }

    public struct CCHEX_SET_PERIOD_TIME_STRU_EXT_INF
    {
        public byte SerialNumber;
        public byte[] Data;
    }

    public struct CCHEX_GET_PERIOD_TIME_STRU_EXT_INF
    {
        public byte SerialNumber;
        public byte[] Data;
    }

    public struct CCHEX_SET_TEAM_INFO_STRU_EXT_INF
    {
        public byte TeamId;
        public byte[] Data;
    }

    public struct CCHEX_GET_TEAM_INFO_STRU_EXT_INF
    {
        public int Result;
        public byte TeamId;
        public byte[] Data;
    }

    public struct CCHEX_GET_BASIC_CFG_INFO_STRU
    {
        public byte[] software_version;
        public byte delay_for_sleep;
        public byte volume;
        public byte language;
        public byte date_format;
        public byte time_format;
        public byte machine_status;
        public byte modify_language;
        public uint password;
    }

    public struct CCHEX_RET_GET_BASIC_CFG_STRU
    {
        public int Result;
        public CCHEX_GET_BASIC_CFG_INFO_STRU Cfg;
    }

    /// <summary>0xFF in a byte field, or 0xFFFFFFFF in password, leaves the setting as it is.</summary>
    public struct CCHEX_SET_BASIC_CFG_INFO_STRU
    {
        public byte delay_for_sleep;
        public byte volume;
        public byte language;
        public byte date_format;
        public byte time_format;
        public byte machine_status;
        public byte modify_language;
        public byte reserved;
        public byte pwd_len;
        public uint password;
    }

    /// <summary>Only passed through: the terminal keeps what it is given and hands it back.</summary>
    public struct CCHEX_GET_BASIC_CFG_INFO2_STRU_EXT_INF { }

    public struct CCHEX_RET_GET_BASIC_CFG2_STRU_EXT_INF
    {
        public CCHEX_GET_BASIC_CFG_INFO2_STRU_EXT_INF config;
    }

    #endregion

    #region helpers

    public static void string_to_byte(string str, byte[] dest, int len)
    {
        ulong.TryParse(str, out ulong value);
        for (int i = len - 1; i >= 0; i--)
        {
            dest[i] = (byte)value;
            value >>= 8;
        }
    }

    public static int Employee_array_to_int32(byte[] id)
    {
        return (int)IdValue(id);
    }

    private static long IdValue(byte[] id)
    {
        long value = 0;
        foreach (byte b in id) value = (value << 8) | b;
        return value;
    }

    public static uint swapInt32(uint value)
    {
        return (value >> 24) | ((value >> 8) & 0xFF00) | ((value << 8) & 0xFF0000) | (value << 24);
    }

    public static string byte_to_string(byte[] data)
    {
        return Encoding.Default.GetString(data).Replace("\0", "");
    }

    public static string byte_to_unicode_string(byte[] data)
    {
        return Encoding.BigEndianUnicode.GetString(data).Replace("\0", "");
    }

    private static byte[] Id(long id)
    {
        byte[] bytes = new byte[5];
        string_to_byte(id.ToString(), bytes, 5);
        return bytes;
    }

    private static byte[] Padded(byte[] text, int size)
    {
        byte[] bytes = new byte[size];
        Array.Copy(text, bytes, Math.Min(text.Length, size));
        return bytes;
    }

    #endregion

    #region sessions and messages

    private class Session
    {
        public int DevIdx;
        public readonly List<KeyValuePair<MsgType, object>> Queue = new List<KeyValuePair<MsgType, object>>();
    }

    private static bool initialized;
    private static int nextHandle = 1;
    private static int nextDevIdx = 1;
    private static readonly Dictionary<IntPtr, Session> sessions = new Dictionary<IntPtr, Session>();
    private static AVComSimulatedTerminal S { get { return Simulator; } }

    public static void CChex_Init()
    {
        initialized = true;
    }

    /// <summary>Opens a session; IntPtr.Zero until CChex_Init has run.</summary>
    public static IntPtr CChex_Start()
    {
        if (!initialized) return IntPtr.Zero;
        IntPtr handle = new IntPtr(nextHandle++);
        sessions[handle] = new Session();
        return handle;
    }

    public static void CChex_Stop(IntPtr handle)
    {
        sessions.Remove(handle);
    }

    /// <summary>Connects and queues the login answer, which carries the terminal's DevIdx.</summary>
    public static int CCHex_ClientConnect(IntPtr handle, byte[] ip, int port)
    {
        // No network connection is made, unlike the real SDK, which connects to the terminal at ip
        // and port. The call only checks Simulator.Online and, when they are set,
        // Simulator.Address and Simulator.Port.
        if (!sessions.TryGetValue(handle, out Session s) || !S.Online) return 0;
        string address = byte_to_string(ip);
        if ((S.Address != null && S.Address != address) || (S.Port != 0 && S.Port != port)) return 0;
        s.DevIdx = nextDevIdx++;
        s.Queue.Clear();
        Reply(s, MsgType.CCHEX_RET_DEV_LOGIN_TYPE, new CCHEX_RET_DEV_LOGIN_STRU { DevIdx = s.DevIdx, Version = Padded(Encoding.Default.GetBytes(S.Firmware), 8) });
        return 1;
    }

    private static Session Connected(IntPtr handle, int devIdx)
    {
        return S.Online && sessions.TryGetValue(handle, out Session s) && s.DevIdx != 0 && s.DevIdx == devIdx ? s : null;
    }

    private static void Reply(Session s, MsgType type, object data)
    {
        s.Queue.Add(new KeyValuePair<MsgType, object>(type, data));
    }

    /// <summary>
    /// Reads queued answers of the terminal devIdx (-1: any) in order, dropping those of other
    /// types. T is one answer structure (the first that matches) or a List of them (every one
    /// that matches). False when no answer matches.
    /// </summary>
    public static bool RunAsyncUpdate<T>(IntPtr handle, int devIdx, List<MsgType> types, out T data, int ms)
    {
        bool isList = typeof(T).IsGenericType && typeof(T).GetGenericTypeDefinition() == typeof(List<>);
        Type item = isList ? typeof(T).GetGenericArguments()[0] : typeof(T);
        data = isList ? (T)Activator.CreateInstance(typeof(T)) : default(T);
        if (!sessions.TryGetValue(handle, out Session s) || (devIdx != -1 && devIdx != s.DevIdx)) return false;
        bool found = false;
        while (s.Queue.Count > 0)
        {
            KeyValuePair<MsgType, object> msg = s.Queue[0];
            s.Queue.RemoveAt(0);
            if (!types.Contains(msg.Key) || !item.IsInstanceOfType(msg.Value)) continue;
            found = true;
            if (!isList)
            {
                data = (T)msg.Value;
                break;
            }
            ((IList)data).Add(msg.Value);
        }
        return found;
    }

    #endregion

    #region terminal commands

    public static int CChex_SetTime(IntPtr handle, int devIdx, int year, int month, int day, int hour, int minute, int second)
    {
        if (Connected(handle, devIdx) == null) return 0;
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

    public static int CChex_GetSNConfig(IntPtr handle, int devIdx)
    {
        Session s = Connected(handle, devIdx);
        if (s == null) return 0;
        Reply(s, MsgType.CCHEX_RET_GET_SN_TYPE, new CCHEX_RET_GET_SN_STRU { sn = Padded(Encoding.Default.GetBytes(S.SerialNumber), 16) });
        return 1;
    }

    public static int CChex_GetRecordInfoStatus(IntPtr handle, int devIdx)
    {
        Session s = Connected(handle, devIdx);
        if (s == null) return 0;
        Reply(s, MsgType.CCHEX_RET_GET_RECORD_INFO_STATUS_TYPE, new CCHEX_RET_DEV_STATUS_STRU { EmployeeNum = (uint)S.Persons.Count, TotalRecNum = (uint)S.Records.Count });
        return 1;
    }

    private static readonly DateTime RecordEpoch = new DateTime(2000, 1, 2);

    public static int CChex_DownloadAllRecords(IntPtr handle, int devIdx)
    {
        Session s = Connected(handle, devIdx);
        if (s == null) return 0;
        foreach (AVComRecord r in S.Records)
        {
            uint seconds = (uint)(r.Time - RecordEpoch).TotalSeconds;
            Reply(s, MsgType.CCHEX_RET_RECORD_INFO_TYPE, new CCHEX_RET_RECORD_INFO_STRU
            {
                EmployeeId = Id(r.EmployeeId),
                Date = BitConverter.GetBytes(swapInt32(seconds)),
                BackId = r.BackId,
                RecordType = r.RecordType,
                WorkType = BitConverter.GetBytes(r.WorkType).Take(3).ToArray()
            });
        }
        return 1;
    }

    public static int CChex_DeleteRecordInfo(IntPtr handle, int devIdx, ref CCHEX_DEL_RECORD_INFO_STRU del)
    {
        if (Connected(handle, devIdx) == null) return 0;
        if (del.del_count == 0)
            S.Records.Clear();
        else
            foreach (AVComRecord r in S.Records.OrderBy(r => r.Time).Take((int)del.del_count).ToList()) S.Records.Remove(r);
        return 1;
    }

    public static int CChex_ListPersonInfo(IntPtr handle, int devIdx)
    {
        Session s = Connected(handle, devIdx);
        if (s == null) return 0;
        foreach (AVComPerson p in S.Persons)
        {
            Reply(s, MsgType.CCHEX_RET_LIST_PERSON_INFO_TYPE, new CCHEX_RET_PERSON_INFO_STRU
            {
                EmployeeId = Id(p.EmployeeId),
                EmployeeName = Padded(Encoding.BigEndianUnicode.GetBytes(p.Name), 64),
                password = p.Password,
                password_len = p.PasswordLength,
                max_password = 6,
                card_id = p.CardId,
                max_card_id = 10,
                DepartmentId = p.DepartmentId,
                GroupId = p.GroupId,
                Mode = p.Mode,
                Fp_Status = S.Templates.Where(t => t.EmployeeId == p.EmployeeId && t.FpIdx < 32).Aggregate(0u, (m, t) => m | (1u << t.FpIdx)),
                Special = p.Special
            });
        }
        return 1;
    }

    /// <summary>Adds or replaces the person and queues the answer (Result 0, or 1 for id 0).</summary>
    public static int CChex_ModifyPersonInfo(IntPtr handle, int devIdx, ref CCHEX_RET_PERSON_INFO_STRU person, int count)
    {
        Session s = Connected(handle, devIdx);
        if (s == null || person.EmployeeId == null) return 0;
        long id = IdValue(person.EmployeeId);
        int result = 1;
        if (id > 0)
        {
            AVComPerson p = S.Persons.FirstOrDefault(x => x.EmployeeId == id);
            if (p == null)
            {
                p = new AVComPerson { EmployeeId = id };
                S.Persons.Add(p);
            }
            p.Name = person.EmployeeName == null ? "" : byte_to_unicode_string(person.EmployeeName);
            p.Password = person.password;
            p.PasswordLength = person.password_len;
            p.CardId = person.card_id;
            p.DepartmentId = person.DepartmentId;
            p.GroupId = person.GroupId;
            p.Mode = person.Mode;
            p.Special = person.Special;
            result = 0;
        }
        Reply(s, MsgType.CCHEX_RET_ULEMPLOYEE2_UNICODE_INFO_TYPE, new CCHEX_RET_DEL_EMPLOYEE_INFO_STRU { Result = result, EmployeeId = person.EmployeeId });
        return 1;
    }

    /// <summary>Queues the answer: Result 0 when the person was there, 1 when not.</summary>
    public static int CChex_DeletePersonInfo(IntPtr handle, int devIdx, ref CCHEX_DEL_PERSON_INFO_STRU del)
    {
        Session s = Connected(handle, devIdx);
        if (s == null || del.EmployeeId == null || del.operation != 0xFF) return 0;
        long id = IdValue(del.EmployeeId);
        bool removed = S.Persons.RemoveAll(p => p.EmployeeId == id) > 0;
        S.Templates.RemoveAll(t => t.EmployeeId == id);
        Reply(s, MsgType.CCHEX_RET_DEL_PERSON_INFO_TYPE, new CCHEX_RET_DEL_EMPLOYEE_INFO_STRU { Result = removed ? 0 : 1, EmployeeId = del.EmployeeId });
        return 1;
    }

    /// <summary>Deletes every person and fingerprint.</summary>
    public static int CChex_InitUserArea(IntPtr handle, int devIdx)
    {
        if (Connected(handle, devIdx) == null) return 0;
        S.Persons.Clear();
        S.Templates.Clear();
        return 1;
    }

    /// <summary>
    /// A real terminal releases its door lock on this command. Here nothing opens: the call only
    /// increments DoorOpenings, and param is ignored.
    /// </summary>
    public static int CCHex_ForcedUnlock(IntPtr handle, int devIdx, IntPtr param)
    {
        if (Connected(handle, devIdx) == null) return 0;
        S.DoorOpenings++;
        return 1;
    }

    /// <summary>Queues the template (Result 0), or Result 1 when there is none.</summary>
    public static int CChex_DownloadFingerPrint(IntPtr handle, int devIdx, byte[] employeeId, byte fingerIdx)
    {
        Session s = Connected(handle, devIdx);
        if (s == null) return 0;
        long id = IdValue(employeeId);
        AVComTemplate t = S.Templates.FirstOrDefault(x => x.EmployeeId == id && x.FpIdx == fingerIdx);
        Reply(s, MsgType.CCHEX_RET_DLFINGERPRT_TYPE, new CCHEX_RET_DLFINGERPRT_STRU
        {
            Result = t == null ? 1 : 0,
            EmployeeId = (byte[])employeeId.Clone(),
            FpIdx = fingerIdx,
            fp_len = (uint)(t?.Data.Length ?? 0),
            Data = t == null ? new byte[0] : (byte[])t.Data.Clone()
        });
        return 1;
    }

    /// <summary>Stores the template of a known person; the answer has Result 0, or 1 when refused.</summary>
    public static int CChex_UploadFingerPrint(IntPtr handle, int devIdx, byte[] employeeId, byte fingerIdx, byte[] data, int len)
    {
        Session s = Connected(handle, devIdx);
        if (s == null) return 0;
        long id = IdValue(employeeId);
        bool ok = S.Persons.Any(p => p.EmployeeId == id) && data != null && len > 0 && len <= data.Length;
        if (ok)
        {
            S.Templates.RemoveAll(t => t.EmployeeId == id && t.FpIdx == fingerIdx);
            S.Templates.Add(new AVComTemplate { EmployeeId = id, FpIdx = fingerIdx, Data = data.Take(len).ToArray() });
        }
        Reply(s, MsgType.CCHEX_RET_ULFINGERPRT_TYPE, new CCHEX_RET_DLFINGERPRT_STRU { Result = ok ? 0 : 1, EmployeeId = (byte[])employeeId.Clone(), FpIdx = fingerIdx, fp_len = (uint)Math.Max(len, 0) });
        return 1;
    }

    public static int CChex_GetPeriodTime(IntPtr handle, int devIdx, byte period)
    {
        Session s = Connected(handle, devIdx);
        if (s == null) return 0;
        S.Periods.TryGetValue(period, out byte[] stored);
        Reply(s, MsgType.CCHEX_RET_GET_PERIOD_TIME_TYPE, new CCHEX_GET_PERIOD_TIME_STRU_EXT_INF { SerialNumber = period, Data = (byte[])stored?.Clone() ?? new byte[0] });
        return 1;
    }

    public static int CChex_SetPeriodTime(IntPtr handle, int devIdx, ref CCHEX_SET_PERIOD_TIME_STRU_EXT_INF period)
    {
        Session s = Connected(handle, devIdx);
        if (s == null) return 0;
        S.Periods[period.SerialNumber] = (byte[])period.Data?.Clone() ?? new byte[0];
        Reply(s, MsgType.CCHEX_RET_SET_PERIOD_TIME_TYPE, new CCHEX_RET_COMMON_STRU { Result = 0 });
        return 1;
    }

    /// <summary>Result 1 for a team never set.</summary>
    public static int CChex_GetTeamInfo(IntPtr handle, int devIdx, byte team)
    {
        Session s = Connected(handle, devIdx);
        if (s == null) return 0;
        bool known = S.Teams.TryGetValue(team, out byte[] stored);
        Reply(s, MsgType.CCHEX_RET_GET_TEAM_INFO_TYPE, new CCHEX_GET_TEAM_INFO_STRU_EXT_INF { Result = known ? 0 : 1, TeamId = team, Data = (byte[])stored?.Clone() ?? new byte[0] });
        return 1;
    }

    public static int CChex_SetTeamInfo(IntPtr handle, int devIdx, ref CCHEX_SET_TEAM_INFO_STRU_EXT_INF team)
    {
        Session s = Connected(handle, devIdx);
        if (s == null) return 0;
        S.Teams[team.TeamId] = (byte[])team.Data?.Clone() ?? new byte[0];
        Reply(s, MsgType.CCHEX_RET_SET_TEAM_INFO_TYPE, new CCHEX_RET_COMMON_STRU { Result = 0 });
        return 1;
    }

    public static int CChex_GetBasicConfigInfo(IntPtr handle, int devIdx)
    {
        Session s = Connected(handle, devIdx);
        if (s == null) return 0;
        CCHEX_GET_BASIC_CFG_INFO_STRU cfg = S.BasicConfig;
        cfg.software_version = Padded(Encoding.Default.GetBytes(S.Firmware), 8);
        Reply(s, MsgType.CCHEX_RET_GET_BASIC_CFG_TYPE, new CCHEX_RET_GET_BASIC_CFG_STRU { Result = 0, Cfg = cfg });
        return 1;
    }

    public static int CChex_SetBasicConfigInfo(IntPtr handle, int devIdx, ref CCHEX_SET_BASIC_CFG_INFO_STRU cfg)
    {
        if (Connected(handle, devIdx) == null) return 0;
        CCHEX_GET_BASIC_CFG_INFO_STRU c = S.BasicConfig;
        if (cfg.delay_for_sleep != 0xFF) c.delay_for_sleep = cfg.delay_for_sleep;
        if (cfg.volume != 0xFF) c.volume = cfg.volume;
        if (cfg.language != 0xFF) c.language = cfg.language;
        if (cfg.date_format != 0xFF) c.date_format = cfg.date_format;
        if (cfg.time_format != 0xFF) c.time_format = cfg.time_format;
        if (cfg.machine_status != 0xFF) c.machine_status = cfg.machine_status;
        if (cfg.modify_language != 0xFF) c.modify_language = cfg.modify_language;
        if (cfg.password != 0xFFFFFFFF) c.password = cfg.password;
        S.BasicConfig = c;
        return 1;
    }

    public static int CChex_GetBasicConfigInfo2(IntPtr handle, int devIdx)
    {
        Session s = Connected(handle, devIdx);
        if (s == null) return 0;
        Reply(s, MsgType.CCHEX_RET_GET_BASIC_CFG2_TYPE, new CCHEX_RET_GET_BASIC_CFG2_STRU_EXT_INF { config = S.BasicConfig2 });
        return 1;
    }

    public static int CChex_SetBasicConfigInfo2(IntPtr handle, int devIdx, ref CCHEX_GET_BASIC_CFG_INFO2_STRU_EXT_INF cfg)
    {
        Session s = Connected(handle, devIdx);
        if (s == null) return 0;
        S.BasicConfig2 = cfg;
        Reply(s, MsgType.CCHEX_RET_SET_BASIC_CFG2_TYPE, new CCHEX_RET_COMMON_STRU { Result = 0 });
        return 1;
    }

    #endregion
}

/// <summary>
/// The one simulated terminal behind AVCom. Address null and Port 0 accept any address and port.
/// </summary>
public class AVComSimulatedTerminal
{
    public bool Online;
    public string Address;
    public int Port;
    public string Firmware;
    public string SerialNumber;
    public TimeSpan ClockOffset;
    public int DoorOpenings;
    public List<AVComPerson> Persons;
    public List<AVComTemplate> Templates;
    public List<AVComRecord> Records;
    public Dictionary<byte, byte[]> Periods;
    public Dictionary<byte, byte[]> Teams;
    public AVCom.CCHEX_GET_BASIC_CFG_INFO_STRU BasicConfig;
    public AVCom.CCHEX_GET_BASIC_CFG_INFO2_STRU_EXT_INF BasicConfig2;

    public AVComSimulatedTerminal()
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
        Firmware = "SIM-2.00";
        SerialNumber = "AVCOMSIM0001";
        ClockOffset = TimeSpan.Zero;
        DoorOpenings = 0;
        Persons = new List<AVComPerson>();
        Templates = new List<AVComTemplate>();
        Records = new List<AVComRecord>();
        Periods = new Dictionary<byte, byte[]>();
        Teams = new Dictionary<byte, byte[]>();
        BasicConfig = new AVCom.CCHEX_GET_BASIC_CFG_INFO_STRU { volume = 5, password = 12345 };
        BasicConfig2 = new AVCom.CCHEX_GET_BASIC_CFG_INFO2_STRU_EXT_INF();
    }
}

public class AVComPerson
{
    public long EmployeeId;
    public string Name = "";
    /// <summary>0xFFFFF: no password.</summary>
    public int Password = 0xFFFFF;
    public byte PasswordLength;
    /// <summary>0xFFFFFFFF: no card.</summary>
    public uint CardId = 0xFFFFFFFF;
    public byte DepartmentId;
    public byte GroupId = 1;
    public byte Mode = 6;
    /// <summary>0xC0 administrator, 0x40 user.</summary>
    public byte Special = 0x40;
}

public class AVComTemplate
{
    public long EmployeeId;
    public byte FpIdx;
    public byte[] Data;
}

public class AVComRecord
{
    public long EmployeeId;
    public DateTime Time;
    /// <summary>0x80 entrance, 0x81 exit (AVCom_Device takes 0x00 as an invalid record).</summary>
    public byte RecordType;
    public byte BackId;
    public int WorkType;
}
