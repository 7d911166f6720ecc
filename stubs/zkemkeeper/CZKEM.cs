// Stand-in for the ZK attendance-terminal SDK (COM library "zkemkeeper", class CZKEM), which
// cannot be had. Only the members the project's code calls (ZK_Device), written from those
// calls. Every CZKEM talks to one simulated terminal kept in memory, CZKEM.Simulator (users,
// fingerprint and face templates, punches, clock, door); a test fills its lists or calls
// Simulator.Reset(). Calls fail (false) unless the object is connected. Machine numbers are
// accepted and ignored, as a terminal reached over the network answers whatever number is sent.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace zkemkeeper
{
    // The class id is the one ZK_Device passes to Type.GetTypeFromCLSID.
    [ComVisible(true), Guid("00853A19-BD51-419B-9269-2DABE57EB61F")]
    public class CZKEM
    {
        public static readonly ZkSimulatedTerminal Simulator = new ZkSimulatedTerminal();

        private bool connected;
        private int commKey;
        // SetStrCardNumber stages a card for the next SetUserInfo; GetStrCardNumber gives the card
        // of the user last returned by GetAllUserInfo.
        private string stagedCard = "";
        private string lastCard = "";
        private List<ZkUser> userBuffer;
        private int userPos;
        private List<ZkRecord> logBuffer;
        private int logPos;

        private ZkSimulatedTerminal T { get { return Simulator; } }

        private bool KeyAccepted { get { return T.Online && commKey == T.CommPassword; } }

        public bool SetCommPassword(int CommKey)
        {
            commKey = CommKey;
            return true;
        }

        public bool Connect_Net(string IPAdd, int Portl)
        {
            connected = KeyAccepted && (T.Address == null || T.Address == IPAdd) && (T.Port == 0 || T.Port == Portl);
            return connected;
        }

        public bool Connect_USB(int MachineNumber)
        {
            connected = KeyAccepted;
            return connected;
        }

        public bool Connect_Com(int ComPort, int MachineNumber, int BaudRate)
        {
            connected = KeyAccepted;
            return connected;
        }

        public void Disconnect()
        {
            connected = false;
            userBuffer = null;
            logBuffer = null;
        }

        public bool IsTFTMachine(int dwMachineNumber)
        {
            return connected && T.IsTFT;
        }

        public bool GetSysOption(int dwMachineNumber, string option, out string value)
        {
            if (connected && T.SysOptions.TryGetValue(option, out string v))
            {
                value = v;
                return true;
            }
            value = "";
            return false;
        }

        /// <summary>Sets the terminal clock to the PC's current time.</summary>
        public bool SetDeviceTime(int dwMachineNumber)
        {
            if (!connected) return false;
            T.Clock = DateTime.Now;
            return true;
        }

        /// <summary>Status 6 is the number of punches in the log; other codes are not simulated.</summary>
        public bool GetDeviceStatus(int dwMachineNumber, int dwStatus, ref int dwValue)
        {
            if (!connected || dwStatus != 6) return false;
            dwValue = T.Records.Count;
            return true;
        }

        public bool GetVendor(ref string strVendor)
        {
            if (!connected) return false;
            strVendor = T.Vendor;
            return true;
        }

        public bool GetProductCode(int dwMachineNumber, out string lpszProductCode)
        {
            lpszProductCode = connected ? T.ProductCode : "";
            return connected;
        }

        public bool GetSerialNumber(int dwMachineNumber, out string lpszSerialNumber)
        {
            lpszSerialNumber = connected ? T.SerialNumber : "";
            return connected;
        }

        public bool GetFirmwareVersion(int dwMachineNumber, ref string strVersion)
        {
            if (!connected) return false;
            strVersion = T.Firmware;
            return true;
        }

        /// <summary>
        /// In this stub the flag is only stored. A real terminal stops taking fingerprints and keys
        /// while disabled, but no call here reads Enabled.
        /// </summary>
        public bool EnableDevice(int dwMachineNumber, bool bFlag)
        {
            if (!connected) return false;
            T.Enabled = bFlag;
            return true;
        }

        /// <summary>
        /// In this stub the call does nothing and only reports the connection. The SDK instead
        /// makes the terminal reload its data after changes. Users and templates written here are
        /// visible through Simulator at once.
        /// </summary>
        public bool RefreshData(int dwMachineNumber)
        {
            return connected;
        }

        #region users

        /// <summary>Buffers the user list that GetAllUserInfo and SSR_GetAllUserInfo then walk.</summary>
        public bool ReadAllUserID(int dwMachineNumber)
        {
            if (!connected) return false;
            userBuffer = T.Users.ToList();
            userPos = 0;
            return true;
        }

        /// <summary>
        /// The SDK's ReadAllTemplate loads every fingerprint template into the PC-side buffer. This
        /// stub reads nothing and only reports the connection, because the template calls here look
        /// up Simulator directly.
        /// </summary>
        public bool ReadAllTemplate(int dwMachineNumber)
        {
            return connected;
        }

        private ZkUser NextUser()
        {
            if (!connected || userBuffer == null || userPos >= userBuffer.Count) return null;
            ZkUser u = userBuffer[userPos++];
            lastCard = string.IsNullOrEmpty(u.Card) ? "0" : u.Card;
            return u;
        }

        public bool SSR_GetAllUserInfo(int dwMachineNumber, out string dwEnrollNumber, out string Name, out string Password, out int Privilege, out bool Enabled)
        {
            ZkUser u = NextUser();
            dwEnrollNumber = u?.EnrollNumber ?? "";
            Name = u?.Name ?? "";
            Password = u?.Password ?? "";
            Privilege = u?.Privilege ?? 0;
            Enabled = u?.Enabled ?? false;
            return u != null;
        }

        public bool GetAllUserInfo(int dwMachineNumber, ref int dwEnrollNumber, ref string Name, ref string Password, ref int Privilege, ref bool Enabled)
        {
            ZkUser u;
            // Users whose number is not an integer cannot be returned through this call.
            do u = NextUser(); while (u != null && !int.TryParse(u.EnrollNumber, out _));
            if (u == null) return false;
            dwEnrollNumber = int.Parse(u.EnrollNumber);
            Name = u.Name;
            Password = u.Password;
            Privilege = u.Privilege;
            Enabled = u.Enabled;
            return true;
        }

        public bool GetStrCardNumber(out string ACardNumber)
        {
            ACardNumber = connected ? lastCard : "";
            return connected;
        }

        public bool SetStrCardNumber(string ACardNumber)
        {
            if (!connected) return false;
            stagedCard = ACardNumber == "0" ? "" : ACardNumber;
            return true;
        }

        public bool SSR_SetUserInfo(int dwMachineNumber, string dwEnrollNumber, string Name, string Password, int Privilege, bool Enabled)
        {
            if (!connected || string.IsNullOrEmpty(dwEnrollNumber)) return false;
            ZkUser u = T.FindUser(dwEnrollNumber);
            if (u == null)
            {
                u = new ZkUser { EnrollNumber = dwEnrollNumber };
                T.Users.Add(u);
            }
            u.Name = Name ?? "";
            u.Password = Password ?? "";
            u.Privilege = Privilege;
            u.Enabled = Enabled;
            u.Card = stagedCard;
            stagedCard = "";
            return true;
        }

        public bool SetUserInfo(int dwMachineNumber, int dwEnrollNumber, string Name, string Password, int Privilege, bool Enabled)
        {
            return SSR_SetUserInfo(dwMachineNumber, dwEnrollNumber.ToString(), Name, Password, Privilege, Enabled);
        }

        public bool GetUserGroup(int dwMachineNumber, int dwEnrollNumber, ref int dwUserGrp)
        {
            ZkUser u = connected ? T.FindUser(dwEnrollNumber.ToString()) : null;
            if (u == null) return false;
            dwUserGrp = u.Group;
            return true;
        }

        public bool SetUserGroup(int dwMachineNumber, int dwEnrollNumber, int dwUserGrp)
        {
            ZkUser u = connected ? T.FindUser(dwEnrollNumber.ToString()) : null;
            if (u == null) return false;
            u.Group = dwUserGrp;
            return true;
        }

        /// <summary>Backup number 12 removes the user with all enrolled data; 0 to 9 one fingerprint.</summary>
        public bool SSR_DeleteEnrollDataExt(int dwMachineNumber, string dwEnrollNumber, int dwBackupNumber)
        {
            ZkUser u = connected ? T.FindUser(dwEnrollNumber) : null;
            if (u == null) return false;
            if (dwBackupNumber == 12)
            {
                T.Users.Remove(u);
                T.Templates.RemoveAll(t => t.EnrollNumber == dwEnrollNumber);
                return true;
            }
            if (dwBackupNumber >= 0 && dwBackupNumber <= 9)
                return T.Templates.RemoveAll(t => t.EnrollNumber == dwEnrollNumber && !t.Face && t.Index == dwBackupNumber) > 0;
            return false;
        }

        public bool DeleteEnrollData(int dwMachineNumber, int dwEnrollNumber, int dwEMachineNumber, int dwBackupNumber)
        {
            return SSR_DeleteEnrollDataExt(dwMachineNumber, dwEnrollNumber.ToString(), dwBackupNumber);
        }

        #endregion

        #region group time zones

        public bool SSR_GetGroupTZ(int dwMachineNumber, int GroupNo, ref int Tz1, ref int Tz2, ref int Tz3, ref int Tz4, ref int Tz5)
        {
            if (!connected || !T.GroupTimeZones.TryGetValue(GroupNo, out int[] tz)) return false;
            Tz1 = tz[0]; Tz2 = tz[1]; Tz3 = tz[2]; Tz4 = tz[3]; Tz5 = tz[4];
            return true;
        }

        public bool SSR_SetGroupTZ(int dwMachineNumber, int GroupNo, int Tz1, int Tz2, int Tz3, int Tz4, int Tz5)
        {
            if (!connected) return false;
            T.GroupTimeZones[GroupNo] = new[] { Tz1, Tz2, Tz3, Tz4, Tz5 };
            return true;
        }

        /// <summary>The group's time zones as 4-digit numbers one after another.</summary>
        public bool GetGroupTZStr(int dwMachineNumber, int GroupIndex, ref string TZs)
        {
            if (!connected || !T.GroupTimeZones.TryGetValue(GroupIndex, out int[] tz)) return false;
            TZs = string.Concat(tz.Select(z => z.ToString("D4")));
            return true;
        }

        /// <summary>Only the first time zone can be read through a single ref int.</summary>
        public bool SetGroupTZs(int dwMachineNumber, int GroupIndex, ref int TZs)
        {
            if (!connected) return false;
            T.GroupTimeZones[GroupIndex] = new[] { TZs, 0, 0, 0, 0 };
            return true;
        }

        #endregion

        #region templates

        public bool GetUserTmpExStr(int dwMachineNumber, string dwEnrollNumber, int dwFingerIndex, out int Flag, out string TmpData, out int TmpLength)
        {
            ZkTemplate t = connected ? T.FindTemplate(dwEnrollNumber, dwFingerIndex, false) : null;
            Flag = t?.Flag ?? 0;
            TmpData = t?.Data ?? "";
            TmpLength = t?.Length ?? 0;
            return t != null;
        }

        public bool SetUserTmpExStr(int dwMachineNumber, string dwEnrollNumber, int dwFingerIndex, int Flag, string TmpData)
        {
            if (!connected || T.FindUser(dwEnrollNumber) == null || dwFingerIndex < 0 || dwFingerIndex > 9 || string.IsNullOrEmpty(TmpData)) return false;
            T.Templates.RemoveAll(t => t.EnrollNumber == dwEnrollNumber && !t.Face && t.Index == dwFingerIndex);
            T.Templates.Add(new ZkTemplate { EnrollNumber = dwEnrollNumber, Index = dwFingerIndex, Flag = Flag, Data = TmpData, Length = TmpData.Length });
            return true;
        }

        public bool GetUserFaceStr(int dwMachineNumber, string dwEnrollNumber, int dwFaceIndex, ref string TmpData, ref int TmpLength)
        {
            ZkTemplate t = connected ? T.FindTemplate(dwEnrollNumber, dwFaceIndex, true) : null;
            if (t == null) return false;
            TmpData = t.Data;
            TmpLength = t.Length;
            return true;
        }

        public bool SetUserFaceStr(int dwMachineNumber, string dwEnrollNumber, int dwFaceIndex, string TmpData, int TmpLength)
        {
            if (!connected || T.FindUser(dwEnrollNumber) == null || string.IsNullOrEmpty(TmpData)) return false;
            T.Templates.RemoveAll(t => t.EnrollNumber == dwEnrollNumber && t.Face && t.Index == dwFaceIndex);
            T.Templates.Add(new ZkTemplate { EnrollNumber = dwEnrollNumber, Index = dwFaceIndex, Face = true, Data = TmpData, Length = TmpLength });
            return true;
        }

        #endregion

        #region attendance log

        /// <summary>Buffers the punch log that SSR_GetGeneralLogData and GetGeneralExtLogData then walk.</summary>
        public bool ReadGeneralLogData(int dwMachineNumber)
        {
            if (!connected) return false;
            logBuffer = T.Records.ToList();
            logPos = 0;
            return true;
        }

        private ZkRecord NextRecord()
        {
            if (!connected || logBuffer == null || logPos >= logBuffer.Count) return null;
            return logBuffer[logPos++];
        }

        public bool SSR_GetGeneralLogData(int dwMachineNumber, out string dwEnrollNumber, out int dwVerifyMode, out int dwInOutMode, out int dwYear, out int dwMonth, out int dwDay, out int dwHour, out int dwMinute, out int dwSecond, ref int dwWorkCode)
        {
            ZkRecord r = NextRecord();
            DateTime t = r?.Time ?? default(DateTime);
            dwEnrollNumber = r?.EnrollNumber ?? "";
            dwVerifyMode = r?.VerifyMode ?? 0;
            dwInOutMode = r?.InOut ?? 0;
            dwYear = t.Year; dwMonth = t.Month; dwDay = t.Day;
            dwHour = t.Hour; dwMinute = t.Minute; dwSecond = t.Second;
            if (r == null) return false;
            dwWorkCode = r.WorkCode;
            return true;
        }

        public bool GetGeneralExtLogData(int dwMachineNumber, ref int dwEnrollNumber, ref int dwVerifyMode, ref int dwInOutMode, ref int dwYear, ref int dwMonth, ref int dwDay, ref int dwHour, ref int dwMinute, ref int dwSecond, ref int dwWorkCode, ref int dwReserved)
        {
            ZkRecord r;
            // Punches whose user number is not an integer cannot be returned through this call.
            do r = NextRecord(); while (r != null && !int.TryParse(r.EnrollNumber, out _));
            if (r == null) return false;
            dwEnrollNumber = int.Parse(r.EnrollNumber);
            dwVerifyMode = r.VerifyMode;
            dwInOutMode = r.InOut;
            dwYear = r.Time.Year; dwMonth = r.Time.Month; dwDay = r.Time.Day;
            dwHour = r.Time.Hour; dwMinute = r.Time.Minute; dwSecond = r.Time.Second;
            dwWorkCode = r.WorkCode;
            dwReserved = 0;
            return true;
        }

        public bool ClearGLog(int dwMachineNumber)
        {
            if (!connected) return false;
            T.Records.Clear();
            return true;
        }

        #endregion

        /// <summary>
        /// In this stub no lock is opened, unlike a real terminal. The call is only counted in
        /// DoorOpenings, and the delay is kept in LastUnlockDelay for a test to check.
        /// </summary>
        public bool ACUnlock(int dwMachineNumber, int Delay)
        {
            if (!connected) return false;
            T.DoorOpenings++;
            T.LastUnlockDelay = Delay;
            return true;
        }
    }

    /// <summary>
    /// The one simulated terminal behind every CZKEM. Address null and Port 0 accept any address
    /// and port; the connection key must equal CommPassword.
    /// </summary>
    public class ZkSimulatedTerminal
    {
        public bool Online;
        public string Address;
        public int Port;
        public int CommPassword;
        public bool IsTFT;
        public string Vendor, ProductCode, SerialNumber, Firmware;
        /// <summary>Options read by GetSysOption, e.g. "BiometricType" ("011": fingerprint and face).</summary>
        public Dictionary<string, string> SysOptions;
        public TimeSpan ClockOffset;
        public bool Enabled;
        public int DoorOpenings;
        public int LastUnlockDelay;
        public List<ZkUser> Users;
        public List<ZkTemplate> Templates;
        public List<ZkRecord> Records;
        public Dictionary<int, int[]> GroupTimeZones;

        public ZkSimulatedTerminal()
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
            CommPassword = 0;
            IsTFT = true;
            Vendor = "Simulated ZK";
            ProductCode = "ZK-SIM";
            SerialNumber = "ZKSIM0001";
            Firmware = "Ver 6.60 (simulated)";
            SysOptions = new Dictionary<string, string> { { "BiometricType", "011" } };
            ClockOffset = TimeSpan.Zero;
            Enabled = true;
            DoorOpenings = 0;
            LastUnlockDelay = 0;
            Users = new List<ZkUser>();
            Templates = new List<ZkTemplate>();
            Records = new List<ZkRecord>();
            GroupTimeZones = new Dictionary<int, int[]>();
        }

        internal ZkUser FindUser(string enrollNumber)
        {
            return Users.FirstOrDefault(u => u.EnrollNumber == enrollNumber);
        }

        internal ZkTemplate FindTemplate(string enrollNumber, int index, bool face)
        {
            return Templates.FirstOrDefault(t => t.EnrollNumber == enrollNumber && t.Index == index && t.Face == face);
        }
    }

    public class ZkUser
    {
        public string EnrollNumber;
        public string Name = "";
        public string Password = "";
        public int Privilege;
        public bool Enabled = true;
        public string Card = "";
        public int Group = 1;
    }

    /// <summary>A fingerprint (Index 0 to 9) or, with Face set, a face template.</summary>
    public class ZkTemplate
    {
        public string EnrollNumber;
        public int Index;
        public bool Face;
        public int Flag;
        public string Data;
        public int Length;
    }

    public class ZkRecord
    {
        public string EnrollNumber;
        public DateTime Time;
        public int VerifyMode;
        public int InOut;
        public int WorkCode;
    }
}
