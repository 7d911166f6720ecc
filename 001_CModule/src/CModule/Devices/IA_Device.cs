/*
 * Defines the members a device class exposes: identity and connection settings, commands for the
 * clock, door, users, biometric data and records, a database-backed queue, a resource flag and a
 * status event. It also declares the connection protocol enum and an AVCom result pair. In the
 * telvetix namespace it declares the punch direction enum with its aliases.
 */
using System;
using System.Collections.Generic;
using Devart.Data.MySql;
using CModule;
using CModule.Devices;
using telvetix;

namespace CModule.Devices
{
    public enum ts_connection_protocol
    {
        undefined = 0,
        tcp = 1,
        udp = 2
    }

    public struct Struct_AVComSocketResult
    {
        public bool result;
        public AVCom.MsgType msg;
    }

    

    public interface IA_Device
    {
        int idDevice { get; set; }
        int idArea { get; set; }
        int devNum { get; set; }
        string devName { get; set; }
        ts_devices devType { get; set; }
        string devKey { get; set; }
        ts_connection_mode connType { get; set; }
        string addr { get; set; }
        int COM_port { get; set; }
        string devicename_for_log { get; }
        device_direction direction { get; set; }
        device_direction direction_slave { get; set; }
        bool direction_APB { get; set; }
        EDeviceWorkcodeMode workcode_mode { get; set; }
        int? workcode_value { get; set; }
        TS_Device_info info { get; set; }
        string Serial { get; set; }
        bool Enabled { get; set; }
        int Port { get; set; }
        bool isBiometric { get; }
        bool CheckNetPort(int timeout = 500);
        bool Connect(bool ForceSyncClock = true, bool ping_device = true, int max_latency = 750);
        void Disconnect(DeviceStatusReport EventToRaise = DeviceStatusReport.Disconnected);
        bool OpenDoor();
        bool SyncClock();
        bool SyncClock(DateTime date_and_time);
        bool GetInfo();
        bool GetRecordsCount();
        bool DelRecords();
        /// <summary>
        /// Cancel and StopCommand are passed by ref, so the method sees the caller's variable
        /// itself rather than a copy.
        /// </summary>
        List<CTS_User> GetUsers(ref bool Cancel);
        dev_userCmd_result SetUsers(List<CTS_User> users, ref bool StopCommand);
        dev_userCmd_result DelUsers(List<CTS_User> users, ref bool StopCommand);
        IA_Device Clone();
        List<bioInfo> GetBiometricData();
        List<bioInfo> GetBiometricData(int idUser);
        void SetBiometricData(bioInfo BioData);
        void SetBiometricData(List<bioInfo> BioDataList);
        /// <summary>
        /// Each queue method has one overload that takes a MySqlConnection and one that does not,
        /// so a caller that already holds a connection can pass it in.
        /// </summary>
        bool CheckQueue(MySqlConnection cn, bool OccupaSeLibero = false, string action = "DeviceBusy");
        bool CheckQueue(bool OccupaSeLibero = false, string action = "DeviceBusy");
        bool StartQueue(MySqlConnection cn, string action = "DeviceBusy");
        bool StartQueue(string action = "DeviceBusy");
        void UpdateQueue(MySqlConnection cn, string action = "");
        void UpdateQueue(string action = "");
        void DeleteQueue(MySqlConnection cn);
        void DeleteQueue();
        void FreeResource();
        void OccupyResource();
        bool IsResourceFree();
        List<TS_Record> GetRecords(string download_id = "", bool isBackground = false);
        void EReportStatus(DeviceStatusReport status, string message = null);
        void EReportStatus(DeviceStatusReport status, params object[] pdata);
        event EventHandler<DeviceMessageEventArgs> ReportStatus;


    }
}

namespace telvetix
{
    /// <summary>
    /// The numbering differs from device_direction, where entrance is 1 and exit is 2. A value
    /// cannot be cast from one enum to the other without mapping. Each alias here equals one of the
    /// three base values.
    /// </summary>
    public enum ts_directions
    {
        Entrance = 0,
        Exit = 1,
        OpenDoor = 4,
        // the names the VB library uses
        entrata = Entrance, ent = Entrance, IN = Entrance, CheckIn = Entrance, work_start = Entrance,
        uscita = Exit, usc = Exit, OUT = Exit, CheckOut = Exit, work_end = Exit,
        /// <summary>
        /// No direction: a door opening, which the calculation leaves out of the pairs.
        /// </summary>
        nessuna = OpenDoor
    }

}
