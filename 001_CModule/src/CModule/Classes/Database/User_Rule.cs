using CModule.Classes.Moduli;
using Devart.Data.MySql;
using Microsoft.VisualBasic;
using System;
using System.Collections.Concurrent;
using System.Linq;
using ToolKit;

namespace CModule.Classes.Database
{
    /*
     * GLOBAL, DEPARTMENT -> Optional per user
     * INDIVIDUAL (user)
     * 
     * LAYERING (1.4.2.7):
     * 1.   Properties template    subtype:0       (always equal to department)
     * 2.   Price overrides        subtype:1       (user > group > department)
     * 3.   Service schedules      subtype:2       (user > department > global)
     * 4-5. Rules (custom)         subtype:255
     *          4 available for specific users (payroll report)
     *          5 available fot other accounting operations
    */

    // LOADING:
    // LOAD -> User (if exist) -> else Template (Deptm -> Global)

    // SAVING TO USER:
    // IF template == master template then load from master template, else create new from scratch

    // SAVING TO TEMPLATE:
    // Save to template

    public enum ETS_Rules_Code
    {
        undefined = 0,
        Rounding = 1,
        DayNight = 2
    }
    /// <summary>
    /// One rule is identified by code, subject id and subject type together.
    /// </summary>
    public class CTS_Rule 
    {
        public int id;
        private ETS_Rules_Code code;
        /// <summary>
        /// The stored name is the enum member name, such as "Rounding". A code outside the enum
        /// yields its number as text.
        /// </summary>
        public string name {  get { return code.ToString(); } }
        public int subject_id;
        public int subject_type;
        public string value1;
        public string value2;

        public CTS_Rule() { }
        public CTS_Rule(ETS_Rules_Code _code, int _subject_id, int _subject_type) { load(_code, _subject_id, _subject_type); }
        public CTS_Rule(ETS_Rules_Code _code, int _subject_id, int _subject_type, MySqlConnection conn) { load(conn, _code, _subject_id, _subject_type); }

        public bool load(ETS_Rules_Code _code, int _subject_id, int _subject_type)
        {
            using (MySqlConnection conn = mysql.NewCN(false))
            {
                return load(conn, _code, _subject_id, _subject_type);
            }
        }

        public bool load(MySqlConnection conn, ETS_Rules_Code _code, int _subject_id, int _subject_type)
        {
            // LIMIT 1 means that if several rows share the key, only one is read.
            var r = mysql.FillDT("SELECT * FROM ts_rules WHERE rls_code = @code And rls_subj_id = @sid And rls_subj_type = @stype LIMIT 1", conn, _code, _subject_id, _subject_type);
            if (r.Rows.Count > 0)
            {
                var row = r.Rows[0];
                id = row["rls_id"].ToInt();
                code = (ETS_Rules_Code)row["rls_code"].ToInt();
                subject_id = row["rls_subj_id"].ToInt();
                subject_type = row["rls_subj_type"].ToInt();
                // A database NULL becomes null rather than an empty string.
                value1 = row["rls_value1"] is System.DBNull ? null : row["rls_value1"].ToString();
                value2 = row["rls_value2"] is System.DBNull ? null : row["rls_value2"].ToString();
                return true;
            } else
            {
                // When no row is found, only the key is set so that a later save inserts under it.
                // Values keep whatever they held; the id is cleared.
                this.id = 0;
                this.subject_id = _subject_id;
                this.subject_type = _subject_type;
                this.code = _code;
                return false;
            }
        }
        /// <summary>
        /// A rule never loaded, never saved or just deleted has id 0.
        /// </summary>
        public bool exist { get { return id > 0; } }
        public int save(MySqlConnection conn)
        {
            if(id == 0)
            {
                // An existing row with the same key is looked up first, so saving turns into an
                // update instead of a duplicate. IsNumeric filters out the empty result when no
                // row matches.
                object newid = mysql.Scalar("SELECT rls_id FROM ts_rules WHERE rls_code = @code And rls_subj_id = @sid And rls_subj_type = @stype", conn, code, subject_id, subject_type);
                if (Information.IsNumeric(newid))
                    id = newid.ToInt();
            }
            if(id == 0)
            {
                id = mysql.Execute_ReturnInsert("INSERT INTO ts_rules (rls_code, rls_name, rls_subj_id, rls_subj_type, rls_value1, rls_value2) VALUES (@code, @name, @sid, @stype, @val1, @val2)", conn, code, name, subject_id, subject_type, value1, value2);
            } else
            {
                mysql.Execute("UPDATE ts_rules SET rls_code = @code, rls_name = @name, rls_subj_id = @sid, rls_subj_type = @stype, rls_value1 = @val1, rls_value2 = @val2 WHERE rls_id = @id", conn, code, name, subject_id, subject_type, value1, value2, id);
            }
            return id;
        }
        public int save()
        {
            using (MySqlConnection conn = mysql.NewCN(false))
            {
                return save(conn);
            }
        }

        public bool delete()
        {
            using (MySqlConnection conn = mysql.NewCN(false))
            {
                return delete(conn);
            }
        }

        public bool delete(MySqlConnection conn)
        {
            // Deleting a rule that was never stored succeeds without touching the database.
            if (!exist) return true;
            bool deleted = mysql.Execute("DELETE FROM ts_rules WHERE rls_id = @id", conn, id);
            // The id is reset so a later save inserts a fresh row.
            if (deleted) id = 0;
            return deleted;
        }

    }
}
