// Stand-in for the CVIOACCESS_COM access-terminal COM library (class TCVIOACCESS_COM), which
// cannot be had. Only the 15 CV* methods the project's code calls (CV_Device), written from those
// calls; each ends with "out int ret", 0 = done, 1 = failed. Every TCVIOACCESS_COM talks to one
// simulated terminal kept in memory, TCVIOACCESS_COM.Simulator (users in slots 1 to 2000, event
// records, clock, mode switch times); a test fills its lists or calls Reset().
// The library's structures (CTUSERINFO_VP, stEvent, stFunctionKey) are not repeated here: they
// live in the product, which references this assembly, so the methods that take them are generic
// over the structure and read or write its fields by name (CardID, Password, WorkID, PersonalInfo,
// SegmentID; RecordIndexN, pCardIDN, RecordTimeN, RecordTypeIDN; KeyValueN, N = 1 to 5).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;

namespace CVIOACCESS_COM
{
    public class TCVIOACCESS_COM
    {
        public static readonly CvSimulatedTerminal Simulator = new CvSimulatedTerminal();

        private const int MaxUsers = 2000;
        private int openMode;
        private bool remoteSet;

        private CvSimulatedTerminal T { get { return Simulator; } }

        /// <summary>Reached through a serial port (mode 1), or over the LAN (mode 2) once CVSetRemoteIPPort found it.</summary>
        private bool Ready { get { return T.Online && (openMode == 1 || (openMode == 2 && remoteSet)); } }

        private static int Result(bool ok)
        {
            return ok ? 0 : 1;
        }

        #region fields of the product's structures, by name

        private static void Put(object boxed, string name, object value)
        {
            FieldInfo f = boxed.GetType().GetField(name);
            if (f != null) f.SetValue(boxed, value == null ? null : Convert.ChangeType(value, f.FieldType, CultureInfo.InvariantCulture));
        }

        private static object Get(object boxed, string name)
        {
            return boxed.GetType().GetField(name)?.GetValue(boxed);
        }

        #endregion

        #region port

        public void CVOpenPort(int mode, int port, int param, ref string addr, out int ret)
        {
            bool ok = T.Online && (mode == 1 || mode == 2);
            openMode = ok ? mode : 0;
            remoteSet = false;
            ret = Result(ok);
        }

        /// <summary>Stores the terminal's address in the function preset; only the simulated terminal's address and port answer.</summary>
        public void CVSetRemoteIPPort(int preset, ref string addr, int port, int reserved, out int ret)
        {
            remoteSet = openMode == 2 && T.Online && (T.Address == null || T.Address == addr) && (T.Port == 0 || T.Port == port);
            ret = Result(remoteSet);
        }

        public void CVClosePort(out int ret)
        {
            ret = Result(openMode != 0);
            openMode = 0;
            remoteSet = false;
        }

        #endregion

        #region terminal settings

        public void CVModeSwitchControl(int machine, int mode, out int ret)
        {
            if (Ready) T.ModeSwitch = mode;
            ret = Result(Ready);
        }

        public void CVSetModeSwitchTime(int machine, int index, string startTime, string endTime, string startTime2, out int ret)
        {
            if (Ready) T.ModeSwitchTimes[index] = new[] { startTime, endTime, startTime2 };
            ret = Result(Ready);
        }

        /// <summary>time is yyMMddHHmmss followed by the two-digit day of the week.</summary>
        public void CVSetTime(int machine, ref string time, out int ret)
        {
            DateTime t = default(DateTime);
            bool ok = Ready && time != null && time.Length >= 12
                && DateTime.TryParseExact(time.Substring(0, 12), "yyMMddHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.None, out t);
            if (ok) T.Clock = t;
            ret = Result(ok);
        }

        public void CVGetVersionInfo(int machine, ref string version, out int ret)
        {
            if (Ready) version = T.Version;
            ret = Result(Ready);
        }

        #endregion

        #region event records

        /// <summary>count receives the number of event records in memory.</summary>
        public void CVReadRecordIndexFor_V4XX(int machine, ref uint count, out int ret)
        {
            if (Ready) count = (uint)T.Records.Count;
            ret = Result(Ready);
        }

        /// <summary>
        /// Reads up to Number (at most 5) records from RecordIndex (1 = oldest) into slots 1 to
        /// Number of the event and function-key structures; Number receives how many were read.
        /// </summary>
        public void CVReadRecordFor_V4XX<TEvent, TKey>(int machine, uint RecordIndex, ref sbyte Number, out TEvent eventInfo, out TKey functionKey, out int ret)
            where TEvent : struct where TKey : struct
        {
            object ev = default(TEvent), key = default(TKey);
            bool ok = Ready && RecordIndex >= 1 && RecordIndex <= T.Records.Count && Number > 0;
            sbyte read = 0;
            if (ok)
            {
                foreach (CvRecord r in T.Records.Skip((int)RecordIndex - 1).Take(Math.Min((int)Number, 5)))
                {
                    read++;
                    Put(ev, "RecordIndex" + read, (int)RecordIndex + read - 1);
                    Put(ev, "pCardID" + read, r.CardID);
                    Put(ev, "RecordTime" + read, r.Time.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture));
                    Put(ev, "RecordTypeID" + read, r.TypeID);
                    Put(key, "KeyValue" + read, r.FunctionKey);
                }
            }
            Number = read;
            eventInfo = (TEvent)ev;
            functionKey = (TKey)key;
            ret = Result(ok);
        }

        public void CVClearEventInfo(int machine, out int ret)
        {
            if (Ready) T.Records.Clear();
            ret = Result(Ready);
        }

        #endregion

        #region users

        public void CVGetUserNumber(int machine, ref ushort count, out int ret)
        {
            if (Ready) count = (ushort)T.Users.Count;
            ret = Result(Ready);
        }

        /// <summary>The user in slot (1 to 2000); unReadCount receives the number of its event records.</summary>
        public void CVReadUserInfo(int machine, ushort slot, ref string cardID, ref string password, ref ushort segmentID, ref ushort unReadCount, out int ret)
        {
            CvUser u = Ready ? T.Users.FirstOrDefault(x => x.Slot == slot) : null;
            if (u != null)
            {
                cardID = u.CardID;
                password = u.Password;
                segmentID = (ushort)u.SegmentID;
                unReadCount = (ushort)T.Records.Count(r => r.CardID == u.CardID);
            }
            ret = Result(u != null);
        }

        /// <summary>Fills the user structure for the card; the card is read before the structure is written.</summary>
        public void CVGetUserRightInf<TUser>(int machine, ref string cardID, out TUser userInfo, out int ret) where TUser : struct
        {
            string card = cardID;
            object info = default(TUser);
            CvUser u = Ready ? T.Users.FirstOrDefault(x => x.CardID == card) : null;
            if (u != null)
            {
                Put(info, "CardID", u.CardID);
                Put(info, "Password", u.Password);
                Put(info, "WorkID", u.WorkID);
                Put(info, "PersonalInfo", u.PersonalInfo);
                Put(info, "SegmentID", u.SegmentID);
            }
            userInfo = (TUser)info;
            ret = Result(u != null);
        }

        /// <summary>
        /// Registers count users (one: user is a single structure). A card already present is
        /// overwritten (editValue 1), a new one takes the lowest free slot (editValue 0).
        /// </summary>
        public void CVMulti_UserRegistry<TUser>(int machine, sbyte count, ref sbyte editValue, ref TUser user, out int ret) where TUser : struct
        {
            object boxed = user;
            string card = Get(boxed, "CardID") as string;
            bool ok = Ready && count == 1 && !string.IsNullOrEmpty(card);
            CvUser u = ok ? T.Users.FirstOrDefault(x => x.CardID == card) : null;
            if (ok && u == null)
            {
                int slot = Enumerable.Range(1, MaxUsers).FirstOrDefault(s => !T.Users.Any(x => x.Slot == s));
                ok = slot != 0;
                if (ok)
                {
                    u = new CvUser { Slot = (ushort)slot, CardID = card };
                    T.Users.Add(u);
                    editValue = 0;
                }
            }
            else if (ok)
            {
                editValue = 1;
            }
            if (ok)
            {
                u.Password = Get(boxed, "Password") as string ?? "FFFFFF";
                u.WorkID = Get(boxed, "WorkID") as string ?? "";
                u.PersonalInfo = Get(boxed, "PersonalInfo") as string ?? "";
                u.SegmentID = Convert.ToSByte(Get(boxed, "SegmentID") ?? (sbyte)0);
            }
            ret = Result(ok);
        }

        /// <summary>Removes the card and everything registered with it.</summary>
        public void CVRemoveUserInfo(int machine, ref string cardID, out int ret)
        {
            string card = cardID;
            ret = Result(Ready && T.Users.RemoveAll(x => x.CardID == card) > 0);
        }

        #endregion
    }

    /// <summary>The one simulated terminal behind every TCVIOACCESS_COM. Address null and Port 0 accept any address and port.</summary>
    public class CvSimulatedTerminal
    {
        public bool Online;
        public string Address;
        public int Port;
        public string Version;
        public TimeSpan ClockOffset;
        public int ModeSwitch;
        public Dictionary<int, string[]> ModeSwitchTimes;
        public List<CvUser> Users;
        public List<CvRecord> Records;

        public CvSimulatedTerminal()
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
            Version = "V4.10 sim";
            ClockOffset = TimeSpan.Zero;
            ModeSwitch = 0;
            ModeSwitchTimes = new Dictionary<int, string[]>();
            Users = new List<CvUser>();
            Records = new List<CvRecord>();
        }
    }

    /// <summary>A registered card (8 hex characters) in Slot 1 to 2000; Password "FFFFFF" means none.</summary>
    public class CvUser
    {
        public ushort Slot;
        public string CardID = "";
        public string Password = "FFFFFF";
        public string WorkID = "";
        public string PersonalInfo = "";
        public sbyte SegmentID;
    }

    /// <summary>An event record; TypeID 9 is a passage on the slave reader.</summary>
    public class CvRecord
    {
        public string CardID = "";
        public DateTime Time;
        public int TypeID;
        public byte FunctionKey;
    }
}
