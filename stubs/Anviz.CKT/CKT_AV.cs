// Stand-in for the structures of the Anviz CKT terminal SDK (the "CKT_AV" container), which
// cannot be had. Field names and types are the ones the project's code reads and writes
// (AVOld_Device, IAVInterop); sizes and the other structures are this stand-in's own, used only
// through CKT_AV_New_interop and CKT_AV_Old_interop. Text fields are in Encoding.Default,
// zero-padded.
using System.Runtime.InteropServices;

public static class CKT_AV
{
    /// <summary>One punch. Time holds "yyyy-MM-dd HH:mm:ss" followed by zeros.</summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct CLOCKINGRECORD
    {
        public int PersonID;
        public int Stat;
        public int BackupCode;
        public int WorkType;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
        public byte[] Time;
    }

    /// <summary>
    /// One user. CardNo 0 or 0xFFFFFFFF means no card; Other above 0 marks an administrator;
    /// FPMark has bit n set when fingerprint n is enrolled.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct PERSONINFO
    {
        public int PersonID;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
        public byte[] Name;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public byte[] Password;
        public uint CardNo;
        public int Group;
        public int Other;
        public int FPMark;
    }

    /// <summary>PERSONINFO with room for a long name.</summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct PERSONINFOEX
    {
        public int PersonID;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 64)]
        public byte[] Name;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 8)]
        public byte[] Password;
        public uint CardNo;
        public int Group;
        public int Other;
        public int FPMark;
    }

    /// <summary>
    /// The firmware text, four characters in each number, the first character in the lowest
    /// byte: "1234" is 0x34333231.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct DEVICEINFO
    {
        public int MajorVersion;
        public int MinorVersion;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct SYSTEMTIME
    {
        public ushort wYear;
        public ushort wMonth;
        public ushort wDayOfWeek;
        public ushort wDay;
        public ushort wHour;
        public ushort wMinute;
        public ushort wSecond;
        public ushort wMilliseconds;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct NETINFO
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
        public byte[] IP;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
        public byte[] Mask;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
        public byte[] Gateway;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
        public byte[] ServerIP;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 6)]
        public byte[] MAC;
        public int Port;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct DATETIMEINFO
    {
        public ushort Year;
        public byte Month;
        public byte Day;
        public byte Hour;
        public byte Minute;
        public byte Second;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct TIMESECT
    {
        public byte StartHour;
        public byte StartMinute;
        public byte EndHour;
        public byte EndMinute;
    }

    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct RINGTIME
    {
        public byte Hour;
        public byte Minute;
    }

    /// <summary>A message shown to one user (PersonID 0: everybody).</summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct CKT_MessageInfo
    {
        public int PersonID;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 48)]
        public byte[] Text;
    }

    // Only passed through: the stand-in keeps what it is given and hands it back.
    public struct CKT_KQState { }
    public struct GPRSinfo { }
    public struct WifiInfo { }
    public struct VerifyFirmware { }
    public struct UploadFile { }
}
