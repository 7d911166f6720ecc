/*
 * Models one device stored in the ts_devices MySQL table and shown as a device node of an area
 * tree. FromDR turns a DataRow read through GetDR into a subclass chosen by device-type family,
 * and save writes the properties back with an INSERT or an UPDATE, depending on whether idDevice
 * is still 0. Port, protocol and name defaults come from devices_shared, which LoadDefaults fills
 * before they are read. A row in ts_devices_queue marks the device busy: CheckQueue tests and
 * optionally claims it, UpdateQueue refreshes its time and DeleteQueue frees it. Status changes go
 * out through ReportStatus, on the subscriber's own thread when it needs one.
 */
using ToolKit;
using Devart.Data.MySql;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Net.NetworkInformation;
using System.Windows.Forms;
using telvetix;

namespace CModule.Devices
{
    public class TS_Device : telvetix.IAreaTreeObject
    {
        /// <summary>
        /// The tree interface members are implemented explicitly, so id, name, shortname, parent_id
        /// and enabled are visible only through an IAreaTreeObject reference, and each maps onto a
        /// public property.
        /// </summary>
        int telvetix.IAreaTreeObject.id
        {
            get { return idDevice; }
        }
        string telvetix.IAreaTreeObject.name
        {
            get { return devName; }
        }
        string telvetix.IAreaTreeObject.shortname
        {
            // Names of up to 22 characters pass unchanged, while longer ones are cut to 20
            // characters plus "..", so a 30-character name becomes 22 characters.
            get { return devName.Length <= 22 ? devName : devName.Substring(0, 20) + ".."; }
        }
        /// <summary>
        /// Every instance, whatever its devType, reports itself as a device node.
        /// </summary>
        public telvetix.AreaTreeObjectType object_type
        {
            get { return telvetix.AreaTreeObjectType.device; }
        }
        int telvetix.IAreaTreeObject.parent_id
        {
            // The area id serves as the parent, and it is 0 when the row had no tsa_id.
            get { return idArea; }
        }
        bool telvetix.IAreaTreeObject.enabled
        {
            get { return Enabled; }
        }

        public int idDevice { get; set; }
        public int idArea { get; set; }
        public int devNum { get; set; }
        public string devName { get; set; }
        public ts_devices devType { get; set; }
        public string devKey { get; set; }
        public ts_connection_mode connType { get; set; }
        public string addr { get; set; }

        /// <summary>
        /// Backing value for Port, where 0 or less means no explicit port and the getter falls back
        /// to the type default.
        /// </summary>
        int _port;
        public int COM_port { get; set; }
        public int COM_baudrate { get; set; }
        public string masterPC { get; set; }
        public TS_Device_info info { get; set; }
        public bool Enabled { get; set; }
        string _Serial;
        public EDeviceWorkcodeMode workcode_mode { get; set; }
        /// <summary>
        /// Stored work code, kept even while workcode_mode is use_original, so switching to another
        /// mode makes it readable again.
        /// </summary>
        int _workcode_value { get; set; }
        public int? workcode_value
        {
            // Reads as null in use_original mode, whatever value is stored.
            get => workcode_mode == EDeviceWorkcodeMode.use_original ? default(int?) : _workcode_value;
            // Assigning null leaves the stored value unchanged, so a row with a null
            // workcode_value keeps the 0 set by the default constructor.
            set => _workcode_value = value == null ? _workcode_value : (int)value;
        }

        /// <summary>
        /// Packs three fields into the decimal digits of one integer, read as three digits after
        /// left-padding with zeros: the hundreds digit is direction_APB, the tens digit is
        /// direction_slave and the units digit is direction. Each field must stay a single digit
        /// and the whole value below 1000, or the fixed positions no longer line up.
        /// </summary>
        int _direction { get; set; }

        public device_direction direction
        {
            // Example: _direction 12 pads to "012", so direction reads the digit at index 2,
            // giving 2, and direction_slave reads index 1, giving 1.
            get => (device_direction)_direction.ToString().PadLeft(3, '0').Substring(2, 1).ToInt();
            // Replaces only the units digit: with _direction 12, setting direction to 3 turns
            // "012" into "013", which is stored as 13.
            set => _direction = _direction.ToString().PadLeft(3, '0').Remove(2, 1).Insert(2, value.ToInt().ToString()).ToInt();
        }
        public device_direction direction_slave
        {
            get => (device_direction)_direction.ToString().PadLeft(3, '0').Substring(1, 1).ToInt();
            set => _direction = _direction.ToString().PadLeft(3, '0').Remove(1, 1).Insert(1, value.ToInt().ToString()).ToInt();
        }
        public bool direction_APB
        {
            get => _direction.ToString().PadLeft(3, '0').Substring(0, 1).ToBool();
            // Writes the flag's integer value into the hundreds digit and leaves the other two
            // digits as they were.
            set => _direction = _direction.ToString().PadLeft(3, '0').Remove(0, 1).Insert(0, value.ToInt().ToString()).ToInt();
        }
        public string Serial
        {
            // The stored serial is returned only for types in the LLKM family list, and every
            // other type reads as "0".
            get { return System.Linq.Enumerable.Contains(devices_shared.devList_LLKM, devType) ? _Serial : "0"; }
            set { _Serial = value; }
        }
        public int Port
        {
            // Loads the shared defaults on demand, so the per-type port is available even if
            // nothing else has loaded them yet.
            get { if (_port > 0) return _port; devices_shared.LoadDefaults(); return devices_shared.devices_default_ports[devType]; }
            set { _port = value; }
        }
        /// <summary>
        /// Virtual so that subclasses can answer differently, and the base version lists the same
        /// nine types that SupportedBioTypes handles.
        /// </summary>
        public virtual bool isBiometric
        {
            get
            {
                switch (devType)
                {
                    case ts_devices.i985:
                    case ts_devices.xFace380:
                    case ts_devices.xFace103:
                    case ts_devices.i955:
                    case ts_devices.M6:
                    case ts_devices.M6P:
                    case ts_devices.iRIS170:
                    case ts_devices.M6XP:
                    case ts_devices.M8P:
                        return true;
                }
                return false;
            }
        }
        public List<bioType> SupportedBioTypes
        {
            get
            {
                // A new list is built on each read and is empty for any type not listed, so
                // changes a caller makes to it do not affect later reads.
                List<bioType> supportedBioTypes = new List<bioType>();
                switch (devType)
                {
                    case ts_devices.i955:
                        supportedBioTypes.Add(bioType.AV_FP);
                        break;
                    case ts_devices.i985:
                    case ts_devices.M8P:
                        supportedBioTypes.Add(bioType.ZK_FP);
                        break;
                    case ts_devices.xFace380:
                        supportedBioTypes.Add(bioType.ZK_Face);
                        break;
                    case ts_devices.xFace103:
                        {
                            supportedBioTypes.Add(bioType.ZK_Face);
                            supportedBioTypes.Add(bioType.ZK_FP);
                            break;
                        }
                    case ts_devices.M6:
                    case ts_devices.M6P:
                        supportedBioTypes.Add(bioType.AV_FP);
                        break;
                    case ts_devices.M6XP:
                        {
                            supportedBioTypes.Add(bioType.AV_FP);
                            supportedBioTypes.Add(bioType.AVCOM_FP);
                            break;
                        }
                    case ts_devices.iRIS170:
                        {
                            supportedBioTypes.Add(bioType.CMI_Iris);
                            supportedBioTypes.Add(bioType.CMI_Face);
                            break;
                        }
                }
                return supportedBioTypes;
            }
        }
        public string devicename_for_log
        {
            // Example: devName "Gate", devNum 3 and idDevice 12 give "Gate [3] (idDevice=12)".
            get { return $"{devName} [{devNum}] (idDevice={idDevice})"; }
        }
        /// <summary>
        /// The defaults describe an unsaved device: idDevice 0 makes save insert a new row, Port 0
        /// defers to the type default, and the serial line settings start at port 3 and 9600 baud.
        /// </summary>
        public TS_Device()
        {
            idDevice = 0;
            idArea = 0;
            devNum = 0;
            devName = "";
            devType = ts_devices.undefined;
            devKey = "";
            connType = ts_connection_mode.undefined;
            addr = "";
            Port = 0;
            COM_port = 3;
            COM_baudrate = 9600;
            _direction = 0;
            masterPC = "";
            info = null;
            Enabled = true;
            Serial = "0";
            workcode_mode = EDeviceWorkcodeMode.use_original;
            _workcode_value = 0;
        }
        /// <summary>
        /// Chains to the default constructor first, so any value the row does not set keeps its
        /// default.
        /// </summary>
        public TS_Device(DataRow dr)
            : this()
        {
            idDevice = dr.Field<int>("idDevice");
            // A null tsa_id means the device has no area, and it becomes 0.
            idArea = dr["tsa_id"].IsDBNullOrNothing() ? 0 : dr.Field<int>("tsa_id");
            devNum = dr.Field<int>("devNum");
            devName = dr.Field<string>("devName");
            devType = dr.Field<ts_devices>("devType");
            devKey = dr.Field<string>("devKey");
            connType = dr.Field<ts_connection_mode>("connType");
            addr = dr.Field<string>("addr");
            Port = dr.Field<int>("port");
            COM_port = dr.Field<int>("COM_port");
            COM_baudrate = dr.Field<int>("COM_baudrate");
            // The workMode column holds the packed direction digits described at _direction, and
            // save writes them back to the same column.
            _direction = dr.Field<int>("workMode");
            masterPC = dr.Field<string>("masterPC");
            Serial = dr.Field<string>("serial");
            Enabled = dr["enabled"].ToBool();
            // The workcode columns are optional, and a table without them yields use_original mode
            // with the stored value left at 0.
            workcode_mode = dr.Table.Columns.Contains("workcode_mode") ? dr.Field<EDeviceWorkcodeMode>("workcode_mode") : EDeviceWorkcodeMode.use_original;
            workcode_value = dr.Table.Columns.Contains("workcode_value") ? dr.Field<int?>("workcode_value") : null;
        }

        /// <summary>
        /// Opens its own connection, which is disposed when the save finishes.
        /// </summary>
        public bool save()
        {
            using (MySqlConnection cn = mysql.NewCN(false))
            {
                return save(cn);
            }
        }

        public bool save(MySqlConnection cn)
        {
            // idDevice 0 marks a device that has never been stored.
            if (idDevice == 0)
            {
                // New rows get an empty masterPC, and the UPDATE branch does not touch that column
                // at all.
                string queryIns = "INSERT INTO ts_devices (devNum, tsa_id, devName, devType, devKey, connType, addr, port, COM_port, COM_baudrate, masterPC, serial, enabled, workMode, workcode_mode, workcode_value) VALUES (@nterm, @idArea, @nome, @tipo, @pwd, @con_mode, @addr, @port, @portCom, @baudCom, '', @serial, @enabled, @Workmode, @wc_mode, @wc_value);";
                // Values follow the order of the placeholders in the query, so adding a column
                // means inserting its value at the matching position.
                object[] paramsIns = new object[] { devNum,
                                                    idArea,
                                                    devName,
                                                    devType,
                                                    devKey,
                                                    connType,
                                                    addr,
                                                    Port,
                                                    COM_port,
                                                    COM_baudrate,
                                                    Serial,
                                                    Enabled,
                                                    _direction,
                                                    workcode_mode,
                                                    workcode_value, };
                // The id returned for the inserted row becomes this device's idDevice, so a later
                // save updates the row instead of inserting it again.
                idDevice = mysql.Execute_ReturnInsert(queryIns, cn, paramsIns);
                // A non-positive id is taken as a failed insert.
                return idDevice > 0 ? true : false;
            }
            else
            {
                System.Text.StringBuilder queryBld = new System.Text.StringBuilder();
                queryBld.Append("UPDATE ts_devices SET ");
                queryBld.Append("devNum = @devNum");
                queryBld.Append(", tsa_id = @idArea");
                queryBld.Append(", devName = @devName");
                queryBld.Append(", devType = @devType");
                queryBld.Append(", devKey = @devKey");
                queryBld.Append(", connType = @connType");
                queryBld.Append(", addr = @addr");
                queryBld.Append(", port = @portTerm");
                queryBld.Append(", COM_port = @portCom");
                queryBld.Append(", COM_baudrate = @baudCom");
                queryBld.Append(", serial = @serial");
                queryBld.Append(", enabled = @enabled");
                queryBld.Append(", workmode = @workmode");
                queryBld.Append(", workcode_mode = @wc_mode");
                queryBld.Append(", workcode_value = @wc_value");
                queryBld.Append(" WHERE idDevice = " + idDevice);
                // Parameters are added in the same order as the SET placeholders, while the WHERE
                // clause carries idDevice directly in the query text.
                List<object> prms = new List<object>();
                prms.Add(devNum);
                prms.Add(idArea);
                prms.Add(devName);
                prms.Add(devType);
                prms.Add(devKey);
                prms.Add(connType);
                prms.Add(addr);
                // Port goes through its getter, so a device with no explicit port saves its type
                // default, as the INSERT branch does too.
                prms.Add(Port);
                prms.Add(COM_port);
                prms.Add(COM_baudrate);
                prms.Add(Serial);
                prms.Add(Enabled);
                prms.Add(_direction);
                prms.Add(workcode_mode);
                prms.Add(workcode_value);
                return mysql.Execute(queryBld.ToString(), cn, prms.ToArray());
            }
        }

        void UpdateWorkMode(int primary, int secondary, bool APB)
        {
            _direction = (direction_APB.ToInt().ToString() + direction_slave.ToInt().ToString() + direction.ToInt().ToString()).ToInt();
        }

        /// <summary>
        /// Any exception from sending the ping, such as an empty or unresolvable address, yields
        /// null, which callers treat as unreachable.
        /// </summary>
        PingReply Ping(int timeout = 500)
        {
            try
            {
                return new Ping().Send(addr, timeout);
            }
            catch
            {
                return null;
            }
        }
        /// <summary>
        /// Only LAN devices with an address are checked, and the type's default protocol decides
        /// whether a ping is sent. Both tcp and udp types count as reachable on a successful ping,
        /// while any other protocol or connection mode gives false.
        /// </summary>
        public bool CheckNetPort(int timeout = 500)
        {
            if (connType == ts_connection_mode.lan && addr.Length > 0)
            {
                devices_shared.LoadDefaults();
                ts_connection_protocol netProtocol = devices_shared.devices_default_protocol[devType];
                PingReply pr;
                switch (netProtocol)
                {
                    case ts_connection_protocol.tcp:
                        pr = Ping(timeout);
                        return pr != null && pr.Status == IPStatus.Success;

                    case ts_connection_protocol.udp:
                        pr = Ping(timeout);
                        return pr != null && pr.Status == IPStatus.Success;
                    default:
                        return false;
                }
            }
            return false;
        }
        /// <summary>
        /// Unlike CheckNetPort, devices not on the LAN are assumed reachable and return true
        /// without any check.
        /// </summary>
        public bool reachable(int timeout = 500)
        {
            if (connType == ts_connection_mode.lan)
            {
                var pingRes = Ping(timeout);
                return pingRes != null && pingRes.Status == IPStatus.Success;
            }
            else
                return true;
        }

        /// <summary>
        /// Uses ts_devices_queue as a busy marker. No row means the device is free, a row younger
        /// than one minute means it is busy, and an older row is treated as abandoned, deleted, and
        /// counted as free. When OccupaSeLibero is set and the device is free, a new row is
        /// inserted to claim it. Any exception is logged and reported as busy.
        /// </summary>
        public bool CheckQueue(MySqlConnection cn, bool OccupaSeLibero = false, string action = "DeviceBusy")
        {
            bool res = false;
            bool del = false;
            try
            {
                string queryCheck = "SELECT q.time FROM ts_devices d INNER JOIN ts_devices_queue q ON d.idDevice = q.idDevice WHERE d.idDevice = @idDevice";
                var dr = mysql.Scalar(cn, queryCheck, idDevice);
                if (dr != null)
                {
                    // The scalar is converted through its string form, so the stored time must
                    // parse under the current culture.
                    var timeReg = DateTime.Parse(dr.ToString());
                    // Example: with a row stamped 10:00:00, a check at 10:00:30 leaves res false,
                    // while a check at 10:01:30 marks the row for deletion and returns true.
                    if (timeReg < DateTime.Now.AddMinutes(-1))
                    {
                        res = true;
                        del = true;
                    }
                }
                else
                    res = true;

                if (del)
                    DeleteQueue(cn);

                if (OccupaSeLibero & res)
                    StartQueue(cn);
            }
            catch (Exception ex)
            {
                tsglobal.WriteLog("Ex[Device->CheckQueue]: " + ex.Message, true);
                res = false;
            }
            return res;
        }
        public bool CheckQueue(bool OccupaSeLibero = false, string action = "DeviceBusy")
        {
            using (MySqlConnection cn = mysql.NewCN(false))
            {
                return CheckQueue(cn, OccupaSeLibero, action);
            }
        }

        /// <summary>
        /// Claims the device by inserting a queue row whose source is this PC's token with ".ADMIN"
        /// appended and whose action is the given label.
        /// </summary>
        public bool StartQueue(MySqlConnection cn, string action = "DeviceBusy")
        {
            string queryInsert = "INSERT INTO ts_devices_queue (idDevice, source, action) VALUES (@idDevice, @TOKEN_USER, @AZIONE)";
            return mysql.Execute(cn, queryInsert, idDevice, tsglobal.Iapp.PCTOKEN + ".ADMIN", action);
        }
        public bool StartQueue(string action = "DeviceBusy")
        {
            using (MySqlConnection cn = mysql.NewCN(false))
            {
                return StartQueue(cn, action);
            }
        }
        public void DeleteQueue(MySqlConnection cn)
        {
            mysql.Execute(cn, "DELETE From ts_devices_queue WHERE idDevice = @idDevice", idDevice);
        }
        public void DeleteQueue()
        {
            using (MySqlConnection cn = mysql.NewCN(false))
            {
                DeleteQueue(cn);
            }
        }

        /// <summary>
        /// Refreshes the row's time to NOW(), so a long operation holding the device keeps
        /// CheckQueue from treating its row as abandoned after one minute. A failed update is only
        /// written to the console.
        /// </summary>
        public void UpdateQueue(MySqlConnection cn, string action = "")
        {
            string queryupdate = "UPDATE ts_devices_queue SET action = @action, time = NOW() WHERE idDevice = @idDev";
            if (!mysql.Execute(cn, queryupdate, action, idDevice))
                Console.WriteLine($"Device->UpdateQueue[id={idDevice}][query={queryupdate}]: Query Fallita");

        }
        public void UpdateQueue(string action = "")
        {
            using (MySqlConnection cn = mysql.NewCN(false))
            {
                UpdateQueue(cn, action);
            }
        }

        /// <summary>
        /// MemberwiseClone makes a shallow copy, so reference members such as info and the
        /// ReportStatus subscribers are shared with the original.
        /// </summary>
        public IA_Device Clone()
        {
            return (IA_Device)MemberwiseClone();
        }

        /// <summary>
        /// Raised by both EReportStatus overloads, and the sender passed to handlers is this
        /// device.
        /// </summary>
        public event EventHandler<DeviceMessageEventArgs> ReportStatus;
        //Report Status to outside
        public virtual void EReportStatus(DeviceStatusReport status, string message = null)
        {
            if (ReportStatus != null)
            {
                // A single enum argument binds to the params constructor, so msgContent is data
                // and data[0] is the status, followed by the message as data[1] if there is one.
                var args = new DeviceMessageEventArgs(status);
                if (message != null) args.data.Add(message);

                Invoker(ReportStatus, args);
            }
        }
        //Report Status to outside
        public virtual void EReportStatus(DeviceStatusReport status, params object[] pdata)
        {
            // Same as above, except that every extra value is appended after the status, in order.
            if (ReportStatus != null)
            {
                var args = new DeviceMessageEventArgs(status);
                foreach (var item in pdata)
                {
                    args.data.Add(item);
                }
                Invoker(ReportStatus, args);
            }
        }
        /// <summary>
        /// Handlers whose target is an ISynchronizeInvoke that needs invoking, such as a WinForms
        /// control owned by another thread, are queued with BeginInvoke and run asynchronously on
        /// that thread. All others run synchronously here through DynamicInvoke, one after another.
        /// </summary>
        private void Invoker(MulticastDelegate Event, EventArgs e)
        {
            foreach (Delegate del in Event.GetInvocationList())
            {
                ISynchronizeInvoke syncer = del.Target as ISynchronizeInvoke;
                if (syncer == null || !syncer.InvokeRequired) del.DynamicInvoke(new object[] { this, e });
                else syncer.BeginInvoke(del, new object[] { this, e });
            }
        }
        #region "static functions"
        /// <summary>
        /// Returns the first matching row, or null when no device has that id.
        /// </summary>
        public static DataRow GetDR(int device_id, MySqlConnection conn)
        {
            var dt_device = mysql.FillDT($"SELECT * FROM ts_devices WHERE idDevice = {device_id} LIMIT 1", conn);
            if (dt_device.Rows.Count > 0)
                return dt_device.Rows[0];
            else
                return null;
        }
        public static DataRow GetDR(int device_id)
        {
            using (MySqlConnection cn = mysql.NewCN(false))
            {
                return GetDR(device_id, cn);
            }
        }

        /// <summary>
        /// Returns null when the id is not found, because FromDR passes a null row through.
        /// </summary>
        public static IA_Device FromID(int device_id, MySqlConnection conn)
        {
            try
            {
                return FromDR(GetDR(device_id, conn));
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        public static IA_Device FromID(int device_id)
        {
            using (MySqlConnection cn = mysql.NewCN(false))
            {
                return FromID(device_id, cn);
            }
        }
        /// <summary>
        /// Picks the concrete class from the family list that contains devType, checked in the
        /// order written, so the first matching family wins. A type in none of the lists throws
        /// NotImplementedException, and a null row gives null.
        /// </summary>
        public static IA_Device FromDR(DataRow dev_dr)
        {
            if (dev_dr != null)
            {
                // The default ports, protocols and names come from ts_devices_list, read once.
                devices_shared.LoadDefaults();
                ts_devices type = dev_dr.Field<ts_devices>("devType");
                if (devices_shared.devList_ZK.Contains(type))
                    return new ZK_Device(dev_dr);
                else if (devices_shared.devList_AV.Contains(type))
                    return new AVOld_Device(dev_dr);
                else if (devices_shared.devList_AVCom.Contains(type))
                    return new AVCom_Device(dev_dr);
                else if (devices_shared.devList_CV.Contains(type))
                    return new CV_Device(dev_dr);
                else if (devices_shared.devList_CMI.Contains(type))
                    return new CMI_Device(dev_dr);
                else if (devices_shared.devList_LLKM.Contains(type))
                    return new LLKM_Device(dev_dr);
                throw new NotImplementedException();
            }
            return null;
        }
        #endregion
    }
}
