/*
 * Turns one ts_devices_users row into the user number, the device id and the stored data and
 * biometric hashes for that pair.
 */
using System.Data;
using System.Windows.Forms;
using Newtonsoft.Json;
using ToolKit;
using Devart.Data.MySql;
using System.Runtime.CompilerServices;


namespace telvetix
{
    public class UserForQueue
    {
        #region public properties

        public int nUser { get; set; }

        public int idDevice {get; set;}

        public string data_hash { get; set; }

        public string bio_hash { get; set; }

        #endregion public properties

        public UserForQueue(DataRow dr)
        {
            nUser = extensions.ToInt(dr["nUser"]);
            idDevice= extensions.ToInt(dr["idDevice"]);
            data_hash = dr["userHash"].ToString();
            bio_hash= dr["userBio"].ToString();
            // An empty userBio, including a database null, which ToString turns into "", is stored
            // as null so that a missing biometric hash can be tested with a null check.
            if (bio_hash== "") { bio_hash = null; }
        }

    }
}
