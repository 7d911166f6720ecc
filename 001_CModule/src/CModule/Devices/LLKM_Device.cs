using System;
using System.Collections.Generic;
using System.Data;
using telvetix;

namespace CModule.Devices
{
    /// <summary>
    /// QR-code door controller (QVisio, QVisioPro). It works offline (connection mode 6, no port): the
    /// visitor cards of QR_Card carry the devices and validity they open for, so there is nothing to
    /// connect to, download or upload.
    /// </summary>
    public class LLKM_Device : TS_Device, IA_Device
    {
        public LLKM_Device() : base() { }
        public LLKM_Device(DataRow dr) : base(dr) { }

        public bool isBiometric => false;

        public bool IsResourceFree() { return !devices_shared.occupato_LLKM; }
        public void OccupyResource() { devices_shared.occupato_LLKM = true; }
        public void FreeResource() { devices_shared.occupato_LLKM = false; }

        /// <summary>
        /// An offline controller cannot be connected: reports ConnFailed.
        /// </summary>
        public bool Connect(bool ForceSyncClock = true, bool ping_device = true, int max_latency = 750)
        {
            EReportStatus(DeviceStatusReport.ConnFailed, devicename_for_log);
            return false;
        }

        public void Disconnect(DeviceStatusReport EventToRaise = DeviceStatusReport.Disconnected)
        {
            EReportStatus(EventToRaise);
        }

        public bool OpenDoor() { throw new NotSupportedException(); }
        public bool SyncClock() { throw new NotSupportedException(); }
        public bool SyncClock(DateTime date_and_time) { throw new NotSupportedException(); }
        public bool GetInfo() { throw new NotSupportedException(); }
        public bool GetRecordsCount() { throw new NotSupportedException(); }
        public bool DelRecords() { throw new NotSupportedException(); }
        public List<CTS_User> GetUsers(ref bool Cancel) { throw new NotSupportedException(); }
        public dev_userCmd_result SetUsers(List<CTS_User> users, ref bool StopCommand) { throw new NotSupportedException(); }
        public dev_userCmd_result DelUsers(List<CTS_User> users, ref bool StopCommand) { throw new NotSupportedException(); }
        public List<TS_Record> GetRecords(string download_id = "", bool isBackground = false) { throw new NotSupportedException(); }
        public List<bioInfo> GetBiometricData() { throw new NotSupportedException(); }
        public List<bioInfo> GetBiometricData(int idUser) { throw new NotSupportedException(); }
        public void SetBiometricData(bioInfo BioData) { throw new NotSupportedException(); }
        public void SetBiometricData(List<bioInfo> BioDataList) { throw new NotSupportedException(); }
    }
}
