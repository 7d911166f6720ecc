/*
 * Holds the latitude, longitude and accuracy of a log entry, all kept as strings. It can show that
 * position on a web map and store it in ts_records_geoloc. Only the connection-taking SQLInsert
 * checks that the entry is linked to a log before writing.
 */
using System;
using Devart.Data.MySql;
using System.Windows.Forms;
using System.Diagnostics;
using CModule;

namespace telvetix
{
    public class ts_geoloc
    {
        #region Properties
        public int id { get; set; }
        public int idLog { get; set; }
        public string Latitude { get; set; }
        public string Longitude { get; set; }
        public string Accuracy { get; set; }
        #endregion
        #region Constructors
        public ts_geoloc() { id = 0; idLog = 0; }
        [Obsolete("This is not used for the moment, it's not obsolete")]
        public ts_geoloc(int idLog)
        {
        }
        #endregion
        #region Functions
        public void Map()
        {
            // All three values are needed to build the map request. If any of them is missing, a
            // localized warning is shown and nothing is opened.
            if (string.IsNullOrEmpty(Accuracy) || string.IsNullOrEmpty(Latitude) || string.IsNullOrEmpty(Longitude))
            {
                MessageBox.Show(tsglobal.GLS("Ts_record", "TsGeolocMap_msgbox"), tsglobal.GLS("Ts_record", "TsGeolocMap_msgbox_map"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }
            try
            {
                // The values are added to the query string as they are, without any encoding. If
                // launching the map fails, the error is only written to the console.
                Process.Start("https://www.mapview.example/map.php?go=1&lat=" + Latitude + "&lng=" + Longitude + "&acc=" + Accuracy);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Ex ts_geoloc.map(): " + ex.Message);
            }
        }
        public bool SQLInsert()
        {
            using (MySqlConnection cn = ToolKit.mysql.NewCN(false))
            {
                return SQLInsert(cn);
            }
        }
        public bool SQLInsert(MySqlConnection cn)
        {
            // When idLog is zero or negative, false is returned and the database is never touched,
            // because && stops before the insert runs.
            return idLog > 0 && ToolKit.mysql.Execute(cn, "INSERT INTO ts_records_geoloc (idLog,latitude,longitude,accuracy) VALUES (@idLog, @lat, @lon, @acc)",
                idLog, Latitude, Longitude, Accuracy);
        }
        #endregion
    }
}
