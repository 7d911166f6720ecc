/*
 * Holds the identification values and counts reported for a device, all starting empty or zero
 * through init. model prefers the name listed for the type in the shared device names, loading
 * them if needed, and otherwise falls back to the trimmed strmodello.
 */
using ToolKit;
using System;
using telvetix;

namespace CModule.Devices
{
    public class TS_Device_info
    {
        public string strVendor;
        public string strmodello;
        public string strserial;
        public string strFW;
        public string StrUtenti;
        public int iRec;
        public int iFP;
        public int iUsers;
        public ts_devices type;
        public TS_Device_info()
        {
            init();
        }
        /// <summary>
        /// The type is set after init, because init resets it to undefined.
        /// </summary>
        public TS_Device_info(ts_devices type)
        {
            init();
            this.type = type;
        }
        void init()
        {
            strVendor = "";
            strmodello = "";
            strserial = "";
            strFW = "";
            StrUtenti = "";
            iRec = 0;
            iFP = 0;
            iUsers = 0;
            type = ts_devices.undefined;
        }
        public string model
        {
            get { devices_shared.LoadDefaults(); return devices_shared.devices_names.ContainsKey((int)type) ? devices_shared.devices_names[(int)type] : strmodello.Trim(); }
        }
    }
}
