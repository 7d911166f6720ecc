// Stand-in for the CMITech iris/face terminal client (CMITech.Client.UMXClient), which cannot be
// had. Only the members the project's code calls (CMI_Device, VB CMIBase), written from those
// calls. Every UMXClient talks to one simulated terminal kept in memory, UMXClient.Simulator
// (users, subjects with iris templates, faces, files, event log, clock, relay); a test fills its
// lists or calls Reset(). As the driver expects, a failing call throws; reads hand out copies.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using CMITech.Client.Entities;
using CMITech.Client.Enums;

namespace CMITech.Client
{
    public class UMXClient : ClientBase
    {
        public static readonly CmiSimulatedTerminal Simulator = new CmiSimulatedTerminal();

        private bool connected;

        private CmiSimulatedTerminal T
        {
            get
            {
                if (!connected || !Simulator.Online) throw new InvalidOperationException("Not connected to the device");
                return Simulator;
            }
        }

        /// <summary>Refused while another client holds the terminal (Simulator.OtherClientConnected).</summary>
        public bool Connect(string address, string sharedSecretKey, bool b1, bool b2, bool b3, bool b4, int timeout, bool b5, bool b6, string s1, string s2)
        {
            connected = Reachable(address) && !Simulator.OtherClientConnected;
            return connected;
        }

        /// <summary>Takes the terminal over from another client.</summary>
        public bool StealConnect(string address, string sharedSecretKey, bool b1, bool b2, bool b3, bool b4, int timeout, bool b5, bool b6, string s1, string s2)
        {
            connected = Reachable(address);
            if (connected) Simulator.OtherClientConnected = false;
            return connected;
        }

        private static bool Reachable(string address)
        {
            return Simulator.Online && (Simulator.Address == null || Simulator.Address == address);
        }

        public bool IsConnected()
        {
            return connected && Simulator.Online;
        }

        public void Disconnect()
        {
            connected = false;
        }

        /// <summary>Takes MMddHHmm, the year, "." and the seconds: "013123592024.05" is 2024-01-31 23:59:05.</summary>
        public void SetDeviceTime(string time)
        {
            CmiSimulatedTerminal t = T;
            int dot = time.IndexOf('.');
            if (time.Length < 11 || dot < 9) throw new FormatException("Bad device time: " + time);
            int P(int start, int length) => int.Parse(time.Substring(start, length), NumberStyles.None, CultureInfo.InvariantCulture);
            t.Clock = new DateTime(P(8, dot - 8), P(0, 2), P(2, 2), P(4, 2), P(6, 2), P(dot + 1, time.Length - dot - 1));
        }

        public string GetConfigString(string key)
        {
            return T.Config.TryGetValue(key, out string value) ? value : "";
        }

        public string GetVersion()
        {
            return T.Version;
        }

        /// <summary>The UUIDs of the users.</summary>
        public List<string> GetUserList()
        {
            return T.Users.Select(u => u.UUID).ToList();
        }

        public List<UserInfo> GetAllUserInfo()
        {
            return T.Users.Select(u => u.Clone()).ToList();
        }

        /// <summary>Each user with the name of its subject.</summary>
        public List<UserSimple> GetAllUserList()
        {
            CmiSimulatedTerminal t = T;
            return t.Users.Select(u => new UserSimple { UserUUID = u.UUID, UserName = t.Subjects.FirstOrDefault(s => s.SubjectUID == u.UUID)?.LastName ?? "" }).ToList();
        }

        private static TItem Find<TItem>(List<TItem> items, Func<TItem, bool> match, string what) where TItem : class
        {
            TItem found = items.FirstOrDefault(match);
            if (found == null) throw new KeyNotFoundException(what + " not found on the device");
            return found;
        }

        public UserInfo GetUserInfoByUUID(string uuid)
        {
            return Find(T.Users, u => u.UUID == uuid, "User " + uuid).Clone();
        }

        public void AddUserInfo(UserInfo user)
        {
            CmiSimulatedTerminal t = T;
            if (string.IsNullOrEmpty(user.UUID) || t.Users.Any(u => u.UUID == user.UUID)) throw new InvalidOperationException("User " + user.UUID + " cannot be added");
            t.Users.Add(user.Clone());
        }

        public void UpdateUserInfoByUUID(UserInfo user)
        {
            CmiSimulatedTerminal t = T;
            int i = t.Users.IndexOf(Find(t.Users, u => u.UUID == user.UUID, "User " + user.UUID));
            t.Users[i] = user.Clone();
        }

        public void DeleteUserInfoByUUID(string uuid)
        {
            CmiSimulatedTerminal t = T;
            t.Users.Remove(Find(t.Users, u => u.UUID == uuid, "User " + uuid));
        }

        public Subject GetSubject(string subjectUID)
        {
            return Find(T.Subjects, s => s.SubjectUID == subjectUID, "Subject " + subjectUID).Clone();
        }

        public void AddSubject(Subject subject)
        {
            CmiSimulatedTerminal t = T;
            if (string.IsNullOrEmpty(subject.SubjectUID) || t.Subjects.Any(s => s.SubjectUID == subject.SubjectUID)) throw new InvalidOperationException("Subject " + subject.SubjectUID + " cannot be added");
            t.Subjects.Add(subject.Clone());
        }

        public void UpdateSubject(Subject subject)
        {
            CmiSimulatedTerminal t = T;
            int i = t.Subjects.IndexOf(Find(t.Subjects, s => s.SubjectUID == subject.SubjectUID, "Subject " + subject.SubjectUID));
            t.Subjects[i] = subject.Clone();
        }

        public void DeleteSubject(string subjectUID)
        {
            CmiSimulatedTerminal t = T;
            t.Subjects.Remove(Find(t.Subjects, s => s.SubjectUID == subjectUID, "Subject " + subjectUID));
        }

        public List<Face> GetFaces()
        {
            return T.Faces.Select(f => f.Clone()).ToList();
        }

        public List<Face> GetFaces(string userID)
        {
            return T.Faces.Where(f => f.UserID == userID).Select(f => f.Clone()).ToList();
        }

        /// <summary>The user must exist and must not have a face of the same SubId yet.</summary>
        public void AddFace(Face face)
        {
            CmiSimulatedTerminal t = T;
            if (!t.Users.Any(u => u.UUID == face.UserID) || t.Faces.Any(f => f.UserID == face.UserID && f.SubId == face.SubId))
                throw new InvalidOperationException("Face " + face.SubId + " of user " + face.UserID + " cannot be added");
            t.Faces.Add(face.Clone());
        }

        public void DeleteFace(string userID, int subId)
        {
            CmiSimulatedTerminal t = T;
            t.Faces.Remove(Find(t.Faces, f => f.UserID == userID && f.SubId == subId, "Face " + subId + " of user " + userID));
        }

        public void SaveFileToDevice(UploadFile kind, byte[] data, string uuid)
        {
            if (kind == UploadFile.None || data == null) throw new ArgumentException("Nothing to save");
            T.Files[(uuid, kind)] = (byte[])data.Clone();
        }

        /// <summary>Switches relay number relay; every call is counted in Simulator.RelayActivations.</summary>
        public void Relay(bool state, int relay)
        {
            CmiSimulatedTerminal t = T;
            t.RelayActivations++;
            t.LastRelay = relay;
        }

        public List<Log> GetLogs()
        {
            return T.Logs.Select(l => l.Clone()).ToList();
        }

        public void DeleteAllLogs()
        {
            T.Logs.Clear();
        }
    }

    /// <summary>The one simulated terminal behind every UMXClient. Address null accepts any address.</summary>
    public class CmiSimulatedTerminal
    {
        public bool Online;
        public string Address;
        public bool OtherClientConnected;
        public string Version;
        /// <summary>Values read by GetConfigString, e.g. "launcher.device.deviceinfo.serialnumber".</summary>
        public Dictionary<string, string> Config;
        public TimeSpan ClockOffset;
        public int RelayActivations;
        public int LastRelay;
        public List<UserInfo> Users;
        public List<Subject> Subjects;
        public List<Face> Faces;
        public Dictionary<(string uuid, UploadFile kind), byte[]> Files;
        public List<Log> Logs;

        public CmiSimulatedTerminal()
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
            OtherClientConnected = false;
            Version = "1.0.0-sim";
            Config = new Dictionary<string, string> { { "launcher.device.deviceinfo.serialnumber", "CMISIM0001" } };
            ClockOffset = TimeSpan.Zero;
            RelayActivations = 0;
            LastRelay = 0;
            Users = new List<UserInfo>();
            Subjects = new List<Subject>();
            Faces = new List<Face>();
            Files = new Dictionary<(string uuid, UploadFile kind), byte[]>();
            Logs = new List<Log>();
        }
    }
}
