using System;
using System.Collections.Generic;
using System.Linq;
using ToolKit;
using Devart.Data.MySql;
using telvetix;

using CModule.Classes.Presence;
using CModule.Classes;
using CModule.Classes.Database;
using CModule.Interfaces;

namespace CModule
{
    /// <summary>
    /// The department node of the C# trees. The VB library's TS_Department derives from
    /// CTS_Department&lt;TS_Department&gt;, so that its tree links are typed on its own class.
    /// </summary>
    public class CTS_Department : CTS_Department<CTS_Department>
    {
        public CTS_Department() : base() { }
        public CTS_Department(string IdDept, MySqlConnection SqlConn = null) : base(IdDept, SqlConn) { }
        public CTS_Department(string IdDept, ref List<CTS_Department> Depts, MySqlConnection SqlConn = null) : base(IdDept, ref Depts, SqlConn) { }
        public CTS_Department(string IdDept, string DeptName, string IdUpDept) : base(IdDept, DeptName, IdUpDept) { }
    }

    /// <summary>
    /// A tree node for a department that also serves as an IUserDept, where both id and num map to
    /// IdDept. Staff, calendars and absences stay empty until the Get and Fill methods load them.
    /// T is the node class of the tree.
    /// </summary>
    public class CTS_Department<T> : TS_TreeNode<T>, IUserDept, ITS_Rules where T : CTS_Department<T>
    {
        private Dictionary<int, T> NodeIDS;
        public UserDeptType type { get { return UserDeptType.Dept; } }

        public int IdDept { get; set; }
        int IUserDept.id { get { return this.IdDept; } set { this.IdDept = value; } }
        int IUserDept.num { get { return this.IdDept; } set { this.IdDept = value; } }
        public string DeptName { get; set; }
        string IUserDept.FullName { get { return this.DeptName; } }
        public int IdUpDept { get; set; }
        int IUserDept.parent_id { get { return this.IdUpDept; } set { this.IdUpDept = value; } }
        public List<CTS_Calendar> Calendars { get; set; }
        public List<CUserSchedulesEx> Absences { get; set; }
        public CTS_CalculationSettings CalculationOptions { get; set; }
        public List<CTS_User> Users { get; set; }
        public CTS_Rule RoundRules { get; set; }


        /// <summary>
        /// Dice se il dept è stato trascinato in memoria per intero oppure quà ci sono dei dati "statici"
        /// </summary>
        public bool IsMinimal { get; set; }
        /// <summary>
        /// Indica se il dept deve comparire nella treeview della parte web delle pianificazioni
        /// </summary>
        public bool IsVisible { get; set; } = true;

        public CTS_Department()
            : base()
        {
            this.IdDept = 0;
            this.DeptName = "";
            this.IdUpDept = 0;
            this.Calendars = new List<CTS_Calendar>();
            this.Absences = new List<CUserSchedulesEx>();
            this.Users = new List<CTS_User>();
            this.SubNodes = new List<T>();
            this.Parent = null;
            IsMinimal = true;
        }
        public CTS_Department(string IdDept, MySqlConnection SqlConn = null)
            : base()
        {
            GetDept(IdDept, SqlConn);
            this.Calendars = new List<CTS_Calendar>();
            this.Absences = new List<CUserSchedulesEx>();
            this.Users = new List<CTS_User>();
            this.SubNodes = new List<T>();
            this.Parent = null;
            IsMinimal = false;
        }
        /// <summary>
        /// The caller's list becomes SubNodes directly, so later changes to either are shared.
        /// Calendars, Absences and Users are not created here.
        /// </summary>
        public CTS_Department(string IdDept, ref List<T> Depts, MySqlConnection SqlConn = null)
            : base()
        {
            GetDept(IdDept, SqlConn);
            this.SubNodes = Depts;
            IsMinimal = false;
        }
        /// <summary>
        /// Builds a node from raw strings without querying the database, and hides it from the web
        /// planning tree.
        /// </summary>
        public CTS_Department(string IdDept, string DeptName, string IdUpDept)
            : base()
        {
            this.IdDept = IdDept.ToInt();
            this.DeptName = DeptName;
            this.IdUpDept = IdUpDept.ToInt();
            this.Calendars = new List<CTS_Calendar>();
            this.Absences = new List<CUserSchedulesEx>();
            this.Users = new List<CTS_User>();
            this.SubNodes = new List<T>();
            this.Parent = null;
            IsMinimal = false;
            IsVisible = false;
        }

        /// <summary>
        /// A connection passed in is disposed by the using block, so the caller cannot reuse it
        /// afterwards. If no row matches the id, Rows[0] throws.
        /// </summary>
        public void GetDept(string IdDept, MySqlConnection SqlConn = null)
        {
            if (SqlConn == null)
                SqlConn = mysql.NewCN();

            using (SqlConn)
            {
                // Recupera i dati del dept
                string DeptSQL = "Select * from Ts_Depts Where IdDept = @IdDept";

                // Only the first row is read.
                System.Data.DataRow DepRow = mysql.FillDT(DeptSQL, SqlConn, IdDept).Rows[0];
                this.IdDept = DepRow["IdDept"].ToInt();
                this.DeptName = DepRow["DeptName"].ToString();
                this.IdUpDept = DepRow["IdUpDept"].ToInt();
            }
            IsMinimal = false;
        }

        public void GetUsers(bool ShowInactive)
        {
            MySqlConnection cn = mysql.NewCN();

            DTreeUserOptions opts = new DTreeUserOptions();
            opts.ShowInactive = ShowInactive;

            GetUsers(ref cn, opts);

            // This overload opens its own connection and closes it here. The ref overloads leave
            // the caller's connection open.
            cn.Close(); cn.Dispose(); cn = null;
        }

        public void GetUsers(ref MySqlConnection Conn)
        {
            DTreeUserOptions opts = new DTreeUserOptions();
            opts.ShowInactive = false;
            opts.GetPict = true;

            GetUsers(ref Conn, opts);
        }

        public void GetUsers(ref MySqlConnection Conn, DTreeUserOptions UserOptions)
        {
            foreach (System.Data.DataRow item in SelectUsers(Conn, UserOptions).Rows)
            {
                CTS_User user = new CTS_User(item);
                if (UserOptions.GetBio)
                    user.GetBio(true);

                Users.Add(user);
            }
        }

        /// <summary>
        /// The rows of the department's staff, one per user with its rules; GetUsers makes a user of
        /// each.
        /// </summary>
        protected System.Data.DataTable SelectUsers(MySqlConnection Conn, DTreeUserOptions UserOptions)
        {
            // Pictures are selected only when requested; otherwise NULL keeps the same column set
            // for CTS_User.
            string selPict = UserOptions.GetPict ? "pict" : "NULL as pict";

            string selectFields = "id, idUser, Username, Name_Last, Name_First, Card, Pwd, idDept, isAdmin, tzGroup, Sex, Nation, Tel1, Tel2, "
                + "Email, cf, code, company_code, tax_code, bank_code, specialty, bDay, dAssunzione, creationDate, Enabled, "
                + selPict
                + ", r.*";


            // The LEFT JOIN keeps staff who have no rules row. GetUsers appends to Users, so calling
            // it twice duplicates entries.
            return mysql.FillDT("Select " + selectFields +
                " from Ts_users u LEFT OUTER JOIN ts_users_rules r ON r.rls_user_index = u.id "
                + " where u.idDept = @IdDept "
                + ((UserOptions.ShowInactive == false) ? "and u.Enabled = 1 " : "") +
                "ORDER BY u.name_last, u.name_first, u.idUser"
                    , Conn, IdDept);
        }

        public void FillCalendars(DateTime DateStart, DateTime DateEnd)
        {
            using (MySqlConnection cn = mysql.NewCN())
            {
                FillCalendars(cn, DateStart, DateEnd);
            }
        }

        /// <summary>
        /// This replaces Calendars on each call. A calendar is kept when its range overlaps
        /// [StartDate, EndDate] at any point, with the end dates counted as inclusive. The date
        /// filter applies only when both bounds are given.
        /// </summary>
        public void FillCalendars(MySqlConnection Conn, DateTime? StartDate = null, DateTime? EndDate = null)
        {
            Calendars = new List<CTS_Calendar>();

            if (Conn == null)
                Conn = mysql.NewCN();

            string sql = string.Format("Select IdPlan,IdDeptUser From ts_schedules where IdDeptUser = @idDept and TypeDeptUser = {0}", (int)UserDeptType.Dept);
            object[] parms;

            // Parameter order must match the order in which @IdDept, @EndDate and @StartDate first
            // appear, which is how FillDT binds them.
            if (StartDate != null && EndDate != null)
            {
                sql += " And NOT (StartDate > @EndDate Or EndDate < @StartDate)";
                parms = new object[] {
                    IdDept, 
                    EndDate,
                    StartDate
                };
            }
            else
            {
                parms = new object[] { IdDept };
            }


            foreach (System.Data.DataRow row in mysql.FillDT(sql, Conn, parms).Rows)
            {
                // Each calendar is loaded on the same connection while the result set is being
                // iterated.
                Calendars.Add(new CTS_Calendar(row["IdPlan"].ToString(), Conn));
            }
        }

        public void FillAbsences(DateTime DateStart, DateTime DateEnd)
        {
            MySqlConnection cn = mysql.NewCN();
            try
            {
                FillAbsences(ref cn, DateStart, DateEnd);
            }
            finally
            {
                cn.Dispose();
            }
        }
        /// <summary>
        /// The department gets a fresh absence list, and every ancestor up to the root has its list
        /// replaced too. Ancestors are loaded through the constructor without cn.
        /// </summary>
        public void FillAbsences(ref MySqlConnection cn, DateTime Date1, DateTime Date2)
        {
            Absences = new List<CUserSchedulesEx>();
            Absences.Add(new CUserSchedulesEx(cn, this.IdDept, Date1, Date2, false));

            T ParentDept = Parent;
            while (ParentDept != null)
            {
                ParentDept.Absences.Clear();
                ParentDept.Absences.Add(new CUserSchedulesEx(ParentDept.IdDept, Date1, Date2, false));
                ParentDept = ParentDept.Parent;
            }
        }



    }
}
