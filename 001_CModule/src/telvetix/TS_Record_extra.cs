/*
 * Holds one row of ts_records_extra, which is a note tied to a log id together with a flag for
 * showing it, and reads and writes that row. The lookup constructor fills the object through
 * GetRecord, which finds the first match by Id or by idLog, and falls back to empty values when no
 * match is found. The insert and update methods each come as a version that takes a connection and
 * a version that opens its own. Clone gives a field-by-field copy.
 */
using System;
using System.Data;
using System.Linq;
using Devart.Data.MySql;
using ToolKit;

namespace telvetix
{
    public class TS_Record_extra
    {
        public int Id {get; set;}
        public int IdLog { get; set;}
        public string LogNote { get; set;}
        public bool ShowNote { get; set;}

        public TS_Record_extra(int id_, int IdLog_, string LogNote_, bool ShowNote_)
        {
            this.Id = id_;
            this.IdLog = IdLog_;
            this.LogNote = LogNote_;
            this.ShowNote = ShowNote_;
        }

        public TS_Record_extra()
        {
            this.Id = 0;
            this.IdLog = 0;
            this.LogNote = "";
            this.ShowNote = false;
        }

        /// <summary>
        /// A missing row and an error during the lookup both lead here, so the object ends up with
        /// Id 0, IdLog 0, an empty note and ShowNote false.
        /// </summary>
        public TS_Record_extra(int Id_, bool UseIdLog = false)
        {
            if (!GetRecord(Id_, UseIdLog))
            {
                this.Id = 0;
                this.IdLog = 0;
                this.LogNote = "";
                this.ShowNote = false;
            }
        }
        /// <summary>
        /// On success all four fields are overwritten and true is returned. When no row is found or
        /// an exception is thrown, false is returned and the exception message is written to the
        /// console.
        /// </summary>
        public bool GetRecord(int Id_, bool UseIdLog = false)
        {
            bool ok = false;
            DataRow dr = null;
            DataTable dt = null;
            try
            {
                using (MySqlConnection cn = mysql.NewCN(true))
                {
                    if (UseIdLog)
                    {
                        dt = mysql.FillDT(cn, "Select * from Ts_records_extra Where idLog = @Idlog LIMIT 1", Id_);
                    }
                    else
                    {
                        dt = mysql.FillDT(cn, "Select * from Ts_records_extra Where Id = @Id LIMIT 1", Id_);
                    }
                    if (dt.Rows.Count > 0)
                    {
                        dr = dt.Rows[0];
                        this.Id = dr.Field<int>("Id");
                        this.IdLog = dr.Field<int>("IdLog");
                        this.LogNote = dr.Field<string>("LogNote");
                        this.ShowNote = dr.Field<bool>("ShowNote");
                        ok = true;
                    }

                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(string.Format("EX GetRecord[id:{0}] {1}", Id_, ex.Message));
            }
            return ok;
        }
        public bool SQLUpdate(MySqlConnection cn)
        {
            // The row to update is chosen by this.Id, and the values are passed in the order of
            // their placeholders.
            return mysql.Execute(cn, @"UPDATE ts_records_extra SET idLog = @idLog, logNote = @logNote, showNote = @showNote Where id = @id", this.IdLog, this.LogNote, this.ShowNote,  this.Id);
        }

        public bool SQLUpdate()
        {
            using (MySqlConnection cn = mysql.NewCN(false))
            {
                return SQLUpdate(cn);
            }
        }
        public bool SQLInsert(MySqlConnection cn)
        {
            // The insert does not read back the new id, so Id keeps whatever value it had before.
            return mysql.Execute(cn, @"INSERT INTO ts_records_extra (idLog,logNote,showNote) VALUES (@idLog, @logNote, @showNote)",
                this.IdLog, this.LogNote, this.ShowNote);
        }

        public bool SQLInsert()
        {
            using (MySqlConnection cn = mysql.NewCN(false))
            {
                return SQLInsert(cn);
            }
        }
        public TS_Record_extra Clone()
        {
            // The copy is shallow, but all four members are values or immutable strings, so
            // changing the copy does not affect the original.
            return (TS_Record_extra)this.MemberwiseClone();
        }
    }
}
