/*
 * Holds QR request data: qr_from_web carries one client request and derives a display name and a
 * device list from its fields, and the device list is built from qr_device objects parsed out of
 * the comma-separated devices string.
 */
using CModule.Classes.Presence;
using System;
using System.Collections.Generic;

namespace CModule
{
    public class qr_device
    {
        public int id;

        public int type;
        public string sn;
        public string name;
        public qr_device(int _id, int _type, string _sn, string _name)
        {
            id = _id;
            type = _type;
            sn = _sn;
            name = _name;
        }
    }
    public class qr_from_web
    {

        public string cognome;
        public string nome;
        public string rs;
        public string piva;
        public string tel;
        public string email;

        public int qr_id;

        public int client_id;
        public DateTime date_start;
        public DateTime date_end;
        public int quantity;
        public string devices;
        public string note_qrcard;
        public string note_email;

        public DateTime req_date;
        public int req_state;

        public qr_from_web()
        {

        }
        /// <summary>
        /// Ricostruisco il nome del cliente (person o company)
        /// </summary>
        public string client_name
        {
            get
            {
                string client = (cognome + " " + nome).Trim();
                // The trim is written back to rs, so reading client_name also changes the stored
                // field.
                rs = rs.Trim();

                // The dash is added only when both parts are present: surname "A", name "B", rs
                // "C" gives "A B - C", while an empty rs gives just "A B".
                if (client.Length > 0 && rs.Length > 0)
                {
                    client += " - ";
                }
                if (rs.Length > 0)
                    client += rs;

                return client;

            }
        }
        public List<qr_device> ldevices
        {
            get{
                List<qr_device> list = new List<qr_device>();
                string[] s1 = this.devices.Split(",".ToCharArray());
                if (s1.Length == 0)
                    return list;
                foreach (string s2 in s1)
                {
                    // Each entry reads "type.sn", so "3.X1" yields type 3 and serial "X1"; entries
                    // whose type is not an integer are skipped.
                    string[] s3 = s2.Split(".".ToCharArray());
                    string stype = s3[0];
                    int type;
                    if (int.TryParse(stype, out type))
                    {
                        string sn = s3[1];
                        // The id is left at 0 and the name is left empty.
                        list.Add(new qr_device(0, type, sn, ""));
                    }
                }
                return list;
            }
        }
    }

}
