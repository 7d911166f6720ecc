/*
 * Holds process-wide state for the terminal SDKs: busy flags, client instances, the device-type
 * lists that assign each type to an SDK family, default tables loaded from the database, and
 * log-mode maps. init_devices_sockets creates the clients that the ZK, AV and CV fields refer to.
 * Alignment runs in two steps. GetCurrentUsers reads the users that ts_devices_users records for
 * each device, and CreateQueueActions compares them with the theoretical users to build insert,
 * update and delete actions per device. The default tables stay empty until LoadDefaults runs.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using ToolKit;

using Devart.Data.MySql;
using telvetix;
using zkemkeeper;

namespace CModule.Devices {
    public static class devices_shared {
        /// <summary>
        /// The last three names are aliases that share the values of success, cancel and exception,
        /// so they compare equal to those members.
        /// </summary>
        public enum bgw_result { undefined, success, cancel, ping_fail, conn_fail, exception, resetting, work_completed = success, quit_loop = cancel, error_ = exception }
        public static bool occupato_ZK = false;
        public static bool occupato_AV = false;
        public static bool occupato_AVCom = false;
        public static bool occupato_CV = false;
        public static bool occupato_AV_old = false;
        public static bool occupato_CMI = false;
        public static bool occupato_LLKM = false;

        /// <summary>
        /// Not assigned anywhere in this class.
        /// </summary>
        public static ConcurrentDictionary<IA_Device, List<TS_Record>> SyncDL_results;

        public static CKT_AV_New AV_New;
        public static CKT_AV_Old AV_old = null;
        public static CZKEM ZK;
        public static Thread thZK;

        public static CMITech.Client.UMXClient CMI_Client;
        public static CVIOACCESS_COM.TCVIOACCESS_COM CV;

        public static string SDK_Name(IA_Device Device) {
            // The first list that contains the type decides the result. devList_AV holds both the
            // new and the old types, so i910 returns "AV". A type in no list returns "UNKNOWN".
            if (devList_ZK.Contains(Device.devType))
                return "ZK";
            else if (devList_AV.Contains(Device.devType))
                return "AV";
            else if (devList_AVCom.Contains(Device.devType))
                return "AVCOM";
            else if (devList_CV.Contains(Device.devType))
                return "CV";
            else if (devList_CMI.Contains(Device.devType))
                return "CMI";
            else if (devList_LLKM.Contains(Device.devType))
                return "LLKM";

            return "UNKNOWN";
        }
        public static ts_devices[] devList_ZK = { ts_devices.i980, ts_devices.i985, ts_devices.xFace380, ts_devices.xFace103, ts_devices.M8P };
        public static ts_devices[] devList_AV_old = { ts_devices.i910, ts_devices.i955 };
        public static ts_devices[] devList_AV_new = { ts_devices.M6, ts_devices.M3P, ts_devices.M6P, ts_devices.M4P };
        /// <summary>
        /// Static field initializers run in textual order, so this line must stay below the two
        /// lists it joins. Otherwise it would read null and fail during type initialization.
        /// </summary>
        public static ts_devices[] devList_AV = devList_AV_new.Concat(devList_AV_old).ToArray();
        public static ts_devices[] devList_AVCom = {
            ts_devices.M4XP, ts_devices.M6XP
        };
        public static ts_devices[] devList_CV = { ts_devices.M3 };
        public static ts_devices[] devList_CMI = { ts_devices.iRIS170 };
        public static ts_devices[] devList_LLKM = { ts_devices.QVisio, ts_devices.QVisioPro };
        public static void init_devices_sockets(bool start_ZK = true, bool start_AV = true, bool start_CV = true) {
            if (start_ZK) {
                try {
                    // The CZKEM instance is created on a background thread, so ZK stays null until
                    // that thread has run; joining thZK waits for it. The surrounding try catches
                    // only failures in creating or starting the thread.
                    thZK = new Thread(() => {
                        ZK = new CZKEM();
                    });
                    thZK.IsBackground = true;
                    thZK.Start();
                } catch (Exception ex) {
                    Console.WriteLine("[Ex]ZKAPI init failed: " + ex.Message);
                }
            }

            if (start_AV) {
                try {
                    // Each SDK has its own try, so a failure here does not stop the CV setup. If
                    // CChex_Init throws, the two AV fields are not assigned.
                    AVCom.CChex_Init();
                    AV_New = new CKT_AV_New();
                    AV_old = new CKT_AV_Old();
                } catch (Exception ex) {
                    Console.WriteLine("[Ex]AVComAPI init failed: " + ex.Message);
                }
            }

            if (start_CV) {
                try {
                    CV = new CVIOACCESS_COM.TCVIOACCESS_COM();
                } catch (Exception ex) {
                    Console.WriteLine("[Ex]CVAPI init failed: " + ex.Message);
                }
            }
        }

        #region CMI
        public static string EncodeCMIString(CMITech.Client.Entities.Face Face) {
            // Joins nine face fields with semicolons in a fixed order, and any reader must split
            // them in the same order.
            return string.Format("{0};{1};{2};{3};{4};{5};{6};{7};{8}", Face.SubId, Face.FaceEyeWidth,
                Face.FaceFeatureSize, Face.FaceFrontalScore, Face.FaceLEDState, Face.FaceLeftEyeX, Face.FaceRightEyeX, Face.FaceRoll, Face.FaceScore);
        }
        #endregion

        #region Subroutine Allineamento
        public static Dictionary<int, Dictionary<int, UserForQueue>> GetCurrentUsers(MySqlConnection cn, ref List<IA_Device> devices) {
            Dictionary<int, Dictionary<int, UserForQueue>> res = new Dictionary<int, Dictionary<int, UserForQueue>>();
            // An exception on one device ends the loop. Devices read before it keep their entries
            // and later ones have none, and CreateQueueActions then skips the devices that have
            // none.
            try {
                foreach (IA_Device Device in devices)
                    res[Device.idDevice] = GetCurrentDeviceUsers(cn, Device.idDevice);

            } catch { }
            return res;
        }
        public static Dictionary<int, Dictionary<int, UserForQueue>> GetCurrentUsers(ref List<IA_Device> devices) {
            // Opens its own connection and disposes it once the users are read.
            using (MySqlConnection cn = mysql.NewCN(false))
                return GetCurrentUsers(cn, ref devices);
        }
        public static Dictionary<int, UserForQueue> GetCurrentDeviceUsers(MySqlConnection cn, int idDevice) {
            Dictionary<int, UserForQueue> DeviceCurrentUsers = new Dictionary<int, UserForQueue>();
            // Keyed by nUser, so if two rows share an nUser, the later row wins.
            foreach (System.Data.DataRow r in mysql.FillDT(cn, "SELECT * FROM ts_devices_users WHERE idDevice = @idDevice;", idDevice).Rows) {
                UserForQueue ufq = new UserForQueue(r);
                DeviceCurrentUsers[ufq.nUser] = ufq;
            }
            return DeviceCurrentUsers;
        }
        public static Dictionary<int, List<QueueAction>> CreateQueueActions(ref List<IA_Device> devices, Dictionary<int, Dictionary<int, UserForQueue>> current_users, Dictionary<int, Dictionary<int, CTS_User>> theorical_users) {
            Dictionary<int, List<QueueAction>> res = new Dictionary<int, List<QueueAction>>();
            foreach (IA_Device device in devices)
                if (theorical_users.ContainsKey(device.idDevice) && theorical_users[device.idDevice] != null && current_users.ContainsKey(device.idDevice) && current_users[device.idDevice] != null) {
                    List<QueueAction> devqueue = CreateDeviceQueueActions(device,
                        current_users[device.idDevice], theorical_users[device.idDevice]);
                    if (devqueue.Count > 0)
                        res[device.idDevice] = devqueue;
                }
            return res;
        }
        public static List<QueueAction> CreateDeviceQueueActions(IA_Device device, Dictionary<int, UserForQueue> current_users, Dictionary<int, CTS_User> theorical_users) {
            List<QueueAction> RES = new List<QueueAction>();

            List<int> alreadyChecked = new List<int>();

            // The biometric hash is compared only when the shortcut setting is on and the device
            // is biometric.
            bool shortcutBioHash = tsglobal.Iapp.shortcut_PersonalInfo_use && device.isBiometric;

            foreach (KeyValuePair<int, UserForQueue> kvp1 in current_users) {
                alreadyChecked.Add(kvp1.Key);

                if (theorical_users.ContainsKey(kvp1.Key)) {
                    UserForQueue currUffq = kvp1.Value;
                    CTS_User theorUser = theorical_users[kvp1.Key];

                    // An update is queued when the data hashes differ. It is also queued when the
                    // biometric check applies, the theoretical BioHash is not null and the stored
                    // bio_hash differs.
                    if ((currUffq.data_hash != theorUser.UserHash) || (shortcutBioHash && theorUser.BioHash != null && currUffq.bio_hash != theorUser.BioHash)) {
                        RES.Add(new QueueAction(device.idDevice, kvp1.Key, QueueActionType.UpdateUser));
                    }

                } else
                    RES.Add(new QueueAction(device.idDevice, kvp1.Key, QueueActionType.DeleteUser));
            }
            // Example: current users {1, 2} and theoretical users {2, 3} give a delete for 1, an
            // update for 2 only if its hashes differ, and an insert for 3.
            foreach (KeyValuePair<int, CTS_User> kvp2 in theorical_users)
                if (!alreadyChecked.Contains(kvp2.Key)) {
                    RES.Add(new QueueAction(device.idDevice, kvp2.Key, QueueActionType.InsertUser));
                }

            return RES;
        }
        #endregion

        #region Logging

        public static Dictionary<ts_devices, int> devices_default_ports = new Dictionary<ts_devices, int>();
        public static Dictionary<ts_devices, ts_connection_mode> devices_default_com_mode = new Dictionary<ts_devices, ts_connection_mode>();
        public static Dictionary<ts_devices, ts_connection_protocol> devices_default_protocol = new Dictionary<ts_devices, ts_connection_protocol>();
        public static Dictionary<int, String> devices_names = new Dictionary<int, string>();

        /// <summary>
        /// Fills the four tables once, before their first use.
        /// </summary>
        public static void LoadDefaults() {
            // Only a caller that finds the ports table empty queries the database. If
            // ts_devices_list has no rows, the table stays empty and the next call queries again.
            lock (devices_default_ports)
                if (devices_default_ports.Count == 0)
                    using (MySqlConnection cn = mysql.NewCN(false))
                        LoadDefaults(cn);
        }

        /// <summary>
        /// Fills the four tables above from ts_devices_list, which the schema upgrade keeps: the
        /// default port, connection mode, protocol (TCP/UDP) and name of each device type.
        /// </summary>
        public static void LoadDefaults(MySqlConnection cn) {
            // Locks the same object as the overload above, which is allowed because Monitor locks
            // are reentrant. A direct call overwrites the entries of every type it reads.
            lock (devices_default_ports) {
                foreach (System.Data.DataRow dr in mysql.FillDT(cn, "SELECT * FROM ts_devices_list").Rows) {
                    ts_devices type = (ts_devices)dr["devType"].ToInt();
                    devices_default_ports[type] = dr["devDefaultPort"].ToInt();
                    devices_default_com_mode[type] = (ts_connection_mode)dr["devDefaultMode"].ToInt();
                    // Parsing ignores case, and text that names no protocol gives undefined.
                    devices_default_protocol[type] = Enum.TryParse(dr["devDefaultProtocol"].ToString(), true, out ts_connection_protocol protocol) ? protocol : ts_connection_protocol.undefined;
                    devices_names[(int)type] = dr["devTypeName"].ToString();
                }
            }
        }

        /// <summary>
        /// Log modes as the terminals report them, mapped the way the 10074 schema upgrade mapped the
        /// stored ones: 1 fingerprint, 2 and 8 card, 4 password, 15 face.
        /// </summary>
        static Dictionary<int, TS_RecordMode> TerminalLogModes() {
            return new Dictionary<int, TS_RecordMode> { { 1, TS_RecordMode.Fingerprint }, { 2, TS_RecordMode.Card }, { 4, TS_RecordMode.Password }, { 8, TS_RecordMode.Card }, { 15, TS_RecordMode.Face } };
        }

        /// <summary>
        /// Each call builds a separate dictionary, so changing the ZK map does not change the AV
        /// map.
        /// </summary>
        public static Dictionary<int, TS_RecordMode> ZK_logMode = TerminalLogModes();
        public static Dictionary<int, TS_RecordMode> AV_logMode = TerminalLogModes();
        /// <summary>
        /// The CV and CMI maps start empty.
        /// </summary>
        public static Dictionary<int, TS_RecordMode> CV_logMode = new Dictionary<int, TS_RecordMode>();
        public static Dictionary<int, TS_RecordMode> CMI_logMode = new Dictionary<int, TS_RecordMode>();
        /// <summary>
        /// Maps the integer value of each TS_RecordMode member to its name.
        /// </summary>
        public static Dictionary<int, String> TS_RecordMode_name = Enum.GetValues(typeof(TS_RecordMode)).Cast<TS_RecordMode>().ToDictionary(m => (int)m, m => m.ToString());
        #endregion
    }
}
