using System;
using System.Text;
using System.Data;
using System.Linq;
using System.Collections.Generic;
using CModule;
using CModule.Classes;
using CModule.Interfaces;
using CModule.Classes.Database;
using CModule.Classes.Presence;
using ToolKit;
using Devart.Data.MySql;
using Newtonsoft.Json;

namespace telvetix
{
    public partial class CTS_User : IUserDept, ITS_Rules
    {
        #region "Proprerties and attributes"

        public virtual int idUser { get; set; } // public getter and setter for interface implementation
        private string username;
        public Byte[] Pict;
        int IUserDept.id
        {
            get { return this.idUser_db; }
            set { this.idUser_db = value; }
        }
        int IUserDept.num
        {
            get { return this.idUser_db; }
            set { this.idUser_db = value; }
        }
        public UserDeptType type
        {
            get { return UserDeptType.User; }
        }
        public virtual int idUser_db { get; set; }
        /// <summary>
        /// getter on this property return the string username if populated, otherwise return the user full name in the format "Cognome Nome"
        /// </summary>
        public string Username
        {
            get
            {
                // An empty stored username falls back to "Cognome Nome", so Username is never
                // null.
                if (username?.Length > 0) { return username; }
                else { return FullName; }
            }
            set { username = value?.Trim() ?? ""; }
        }
        public string Nome { get; set; }
        public string Cognome { get; set; }
        public Boolean isAdmin { get; set; }
        public string Card { get; set; }
        public string Pwd { get; set; }
        public int tzGroup { get; set; }
        public virtual int idDept { get; set; }
        int IUserDept.parent_id
        {
            get { return this.idDept; }
            set { this.idDept = value; }
        }
        public string sex { get; set; }
        public string nation { get; set; }
        public string tel1 { get; set; }
        public string tel2 { get; set; }
        public string email { get; set; }
        public string CF { get; set; }
        public string code { get; set; }
        public string company_code { get; set; }
        public string tax_code { get; set; }
        public string bank_code { get; set; }
        public string specialty { get; set; }
        public DateTime bDay { get; set; }
        public DateTime dAssunzione { get; set; }
        public TS_User_Rules Rules { get; set; }
        public Boolean enabled { get; set; }
        public Boolean IsInitialized
        {
            get { return (this.idUser_db != 0); }
        }
        private List<bioInfo> _Bio { get; set; }
        public List<bioInfo> Bio
        {
            get
            {
                if (_Bio != null) { return _Bio; }
                return new List<bioInfo>();
            }
        }
        public String tmp1 { get; set; }
        public String tmp2 { get; set; }
        /// <summary>
        ///  for IRIS first 3 bytes are 00 so,IRIS count 5 bytes in decimal （0-9999999999）
        ///  so whiegand-max-bits is 34    2^34-1=17,179,869,183
        /// then conver card number to 10 decimal places 
        /// </summary>
        public string CardIRIS
        {
            get
            {
                // An empty or blank Card yields the sentinel "00000000", which later collapses to
                // an empty string; any non-numeric Card makes Convert.ToUInt64 throw.
                string dex = "";

                if (string.IsNullOrWhiteSpace(this.Card)) { dex = "00000000"; }
                else { dex = Convert.ToUInt64(this.Card).ToString("X"); }

                // Pad to an even number of hex digits so the string splits cleanly into whole
                // bytes.
                if (dex.Length % 2 > 0) { dex = "0" + dex; }
                if (dex != "00000000")
                {
                    var lon = dex.Length;
                    // Reverse the byte order, so the least significant byte comes first: card
                    // 305419896 is hex 12345678 and becomes 78563412.
                    dex = String.Join("", Enumerable.Reverse(extensions.explode(dex, 2)));

                    // Insert a space after every byte but the last; each earlier insert shifts
                    // later positions by one, hence the extra "+ i". For 78563412 the result is
                    // "78 56 34 12".
                    for (var i = 0; i <= lon / 2 - 2; i++)
                    {
                        var fpos = ((i + 1) * 2) + i;
                        dex = dex.Insert(fpos, " ");
                    }
                }
                else { dex = ""; }

                return dex;
            }
        }
        public virtual string FullName 
        { 
            get 
            { 
                return (this.Cognome + " " + this.Nome).Trim(); 
            } 
        }
        /// <summary>
        /// returns the best human representation of the user
        /// </summary>
        public string GetFullName
        {
            get
            {
                string result = "";

                if ((this.Cognome + " " + this.Nome).Trim().Length > 0)
                {
                    result = (this.Cognome + " " + this.Nome).Trim();
                }
                else if (this.Username.Trim().Length > 0)
                {
                    result = this.Username.Trim();
                }
                else
                {
                    result = string.Format("[{0}]", this.idUser);
                }

                return result;
            }
        }
        /// <summary>
        /// returns the best human representation of the user with the number appended
        /// so, if just the ID is available, it gives [100]
        /// </summary>
        public string GetFullNameWithID
        {
            get
            {
                string result = "";

                if ((this.Cognome + " " + this.Nome).Trim().Length > 0)
                {
                    result = (this.Cognome + " " + this.Nome).Trim() + string.Format(" [{0}]", this.idUser);
                }
                else if (this.Username.Trim().Length > 0)
                {
                    result = string.Format("{0} [{1}]", this.Username.Trim(), this.idUser);
                }
                else
                {
                    result = string.Format("[{0}]", this.idUser);
                }
                return result;
            }
        }

        public virtual bool IsMinimal { get; set; }

        [JsonIgnore]
        public List<CTS_Calendar> Calendars { get; set; }
        [JsonIgnore]
        public List<CUserSchedulesEx> Absences { get; set; }
        [JsonIgnore]
        public CTS_Rule RoundRules { get; set; }
        [JsonIgnore]
        public CTS_CalculationSettings CalculationOptions { get; set; }

        #endregion

        #region "Constructors"

        public CTS_User()
        {
            this.idUser = 0;
            this.idUser_db = 0;
            this.username = "";
            this.Nome = "";
            this.Cognome = "";
            this.isAdmin = false;
            this.Card = "";
            this.Pwd = "";
            this.tzGroup = 1;
            this.idDept = 1;
            this.sex = "";
            this.nation = "";
            this.tel1 = "";
            this.tel2 = "";
            this.email = "";
            this.CF = "";
            this.code = "";
            this.company_code = "";
            this.specialty = "";
            this.tax_code = "";
            this.bank_code = "";
            this.dAssunzione = DateTime.Today;
            this.bDay = DateTime.Today;
            this.Pict = null;
            this.Rules = new TS_User_Rules();
            this.enabled = true;
            this.tmp1 = "";
            this.tmp2 = "";
            this.IsMinimal = true;
        }

        /// <summary>
        /// constructor that reads the record data from a DatabaseRow object
        /// </summary>
        /// <param name="dr">the database row from which the data must be read</param>
        public CTS_User(DataRow dr)
        {
            this.LoadUserFromDB(dr);
        }
        /// <summary>
        /// Constructor that reads a User from the selected database identified by the idDB input value (the underlying database ID)
        /// </summary>
        /// <param name="UserID"> the id on database of the selected user </param>
        public CTS_User(int UserID)
        {
            this.LoadUserFromDB(UserID);
        }
        /// <summary>
        /// Constructor that reads a User by UserID and type validation
        /// </summary>
        /// <param name="UserID">the user identifier</param>
        /// <param name="idDB">if true read user by the underlying database ID, otherwise read Id from its identification number</param>
        public CTS_User(int UserID, Boolean idDB)
        {
            this.LoadUserFromDB(UserID, idDB);
        }

        /// <summary>
        /// Costruttore standard, legge un utente e il suo profilo dal DB
        /// </summary>
        /// <param name="UserID">ID DB se idDB è vero altrimenti ID utente</param>
        /// <param name="idDB">se vero legge da ID DB se falso legge da ID utente</param>
        /// <param name="cn">Connessione Database gia aperta</param>
        public CTS_User(int UserID, Boolean idDB, MySqlConnection cn)
        {
            this.LoadUserFromDB(UserID, idDB, cn);
        }

        /// <summary>
        /// questo metodo carica i dati dell'utente a partire dalla riga di una tabella
        /// </summary>
        /// <param name="dr">La riga dalla quale leggere i dati</param>
        private void LoadUserFromDB(DataRow dr)
        {
            try
            {
                //table users fields
                this.idUser_db = dr["id"].ToInt(); // id su DB
                this.idUser = dr["idUser"].ToInt(); // numero utente
                this.Cognome = dr["name_last"].ToString();
                this.Nome = dr["name_first"].ToString();
                this.Username = dr["username"].ToString();
                this.idDept = dr["idDept"].ToInt();
                this.Card = dr["Card"].ToString();
                this.Pwd = dr["Pwd"].ToString();
                this.enabled = dr["enabled"].ToBool();
                this.isAdmin = dr["isAdmin"].ToBool();
                this.tzGroup = dr["tzGroup"].ToInt();
                this.sex = common.IsDBNullOrNothing(dr["sex"]) ? "" : dr["sex"].ToString();
                this.tel1 = common.IsDBNullOrNothing(dr["tel1"].ToString()) ? "" : dr["tel1"].ToString();
                this.tel2 = common.IsDBNullOrNothing(dr["tel2"].ToString()) ? "" : dr["tel2"].ToString();
                this.CF = dr["cf"].ToString();
                this.code = dr["code"].ToString();
                this.company_code = dr["company_code"].ToString();
                this.tax_code = dr["tax_code"].ToString();
                this.bank_code = dr["bank_code"].ToString();
                this.specialty = common.IsDBNullOrNothing(dr["specialty"]) ? "" : dr["specialty"].ToString();
                this.email = common.IsDBNullOrNothing(dr["email"].ToString()) ? "" : dr["email"].ToString();
                this.nation = common.IsDBNullOrNothing(dr["nation"].ToString()) ? "" : dr["nation"].ToString();
                this.bDay = common.IsDBNullOrNothing(dr["bDay"]) ? DateTime.Today : dr.Field<DateTime>("bDay");
                this.dAssunzione = common.IsDBNullOrNothing(dr["dAssunzione"]) ? DateTime.Today : dr.Field<DateTime>("dAssunzione");
                if (!common.IsDBNullOrNothing(dr["pict"])) { this.Pict = (byte[])dr["pict"]; }
                this.IsMinimal = false;
                //table users_rules fields
                this.Rules = new TS_User_Rules(dr);
            }
            catch (Exception e)
            {
                // Reset so IsInitialized reports false before the exception is rethrown; the
                // original exception detail only reaches the console.
                this.idUser_db = 0;
                Console.WriteLine("EX TS_User.New[" + dr.ToString() + "]: " + e.Message);
                this.IsMinimal = true;
                throw new Exception("Lettura utente fallita");
            }
        }

        /// <summary>
        /// questo metodo carica i dati dell'utente a partire dall'ID numerico nel DB o dal numero tessera, se idDB è vero, oppure a partire dall'ID utente altrimenti
        /// </summary>
        /// <param name="UserID">il valore numerico dell'utente (o ID DB o numero tessera)</param>
        /// <param name="idDB">definisce il tipo di UserID, se Vero l'ID utente deve essere l'id numerico DB, se falso deve essere il campo ID Utente,</param>
        private void LoadUserFromDB(int UserID, Boolean idDB = true)
        {
            using(MySqlConnection cn = mysql.NewCN(false))
            {
                this.LoadUserFromDB(UserID, idDB, cn);
            }
        }

        private void LoadUserFromDB(int UserID, Boolean idDB, MySqlConnection cn)
        {

            try
            {
                string sql = "";
                if (idDB) { sql = string.Format("SELECT * FROM ts_users u LEFT OUTER JOIN ts_users_rules r ON r.rls_user_index = u.id WHERE u.id = {0} LIMIT 1", UserID); }
                else { sql = string.Format("SELECT * FROM ts_users u LEFT OUTER JOIN ts_users_rules r ON r.rls_user_index = u.id WHERE u.idUser = {0} LIMIT 1", UserID); }
                DataTable dt = mysql.FillDT(cn, sql);

                if (dt.Rows.Count > 0) { this.LoadUserFromDB(dt.Rows[0]); }
                else { this.IsMinimal = true; }
                dt.Dispose();
            }
            catch (Exception e)
            {
                this.IsMinimal = true;
                this.idUser_db = 0;
                Console.WriteLine(string.Format("EX TS_User.New[{0}-{1}]: {2}", UserID, idDB, e.Message));
                throw new Exception("Lettura utente fallita");
            }
        }

        /// <summary>
        /// Crea un TS_User, basato su ID DB, da usare nella coda eventi senza generare query e tentativi di connessione
        /// </summary>
        /// <param name="dru"> la riga del database da cui leggere i dati </param>
        public static CTS_User CreateUserForQueue(DataRow dru)
        {
            return new CTS_User()
            {
                idUser_db = dru.Field<int>("id"),
                idUser = dru.Field<int>("num"),
                Cognome = dru["name_last"].ToString(),
                Nome = dru["name_first"].ToString(),
                Username = dru["username"].ToString(),
                idDept = dru.Field<int>("idDept"),
                Card = dru["Card"].ToString(),
                Pwd = dru["Pwd"].ToString(),
                isAdmin = dru["isAdmin"].ToBool(),
                tzGroup = dru.Field<int>("tzGroup")
            };
        }

        /// <summary>
        /// Fills all the user's absences from database
        /// This is equivalent of calling obtain_abs_list
        /// </summary>
        /// <param name="StartDate">the date starting from which the list of elements must be gathered</param>
        /// <param name="EndDate">the date ending at which we have to stop the gathering of elements</param>
        public void FillAbsences(DateTime StartDate, DateTime EndDate)
        {
            using (MySqlConnection cn = mysql.NewCN(true))
            {
                this.FillAbsences(cn, StartDate, EndDate);
            }
        }

        /// <summary>
        /// Utility function to create a Dictionary of type [user_number, user_object] from an input List
        /// </summary>
        /// <param name="users">the list of the users to be transformed in a Dictionary</param>
        /// <returns>Returns a dictionary containing the input users with the user number as key</returns>
        public static Dictionary<int, CTS_User> CreateDictionaryFromList(List<CTS_User> users)
        {
            Dictionary<int,CTS_User> dict = new Dictionary<int,CTS_User>();
            // A later user with the same number replaces an earlier one instead of throwing.
            users.ForEach(u => { dict[u.idUser] = u; });
            return dict;
        }

        /// <summary>
        /// User hash list, each string represent a property value, you can concat them to have an unique user hash.
        /// If the user idUser is 0 the method return a null list.
        /// </summary>
        public List<string> UserHashStrings
        {
            get
            {
                if (this.idUser == 0) { return null; }
                // The order of these values fixes the hash; reordering or adding a field changes
                // every UserHash and makes all devices look out of date.
                return new List<string> { this.Username, this.GetCard(), this.Pwd, this.isAdmin.ToInt().ToString(), this.tzGroup.ToString() };
            }
        }
        /// <summary>
        /// Return the user's profile hash
        /// </summary>
        public string UserHash
        {
            get
            {
                string strings = string.Join("", this.UserHashStrings ?? new List<string>());
                if (string.IsNullOrWhiteSpace(strings)) { return null; }
                else { return common.SimpleMD5(this.idUser.ToString() + strings); }
            }
        }
        /// <summary>
        /// Return the user's bio hash
        /// </summary>
        public string BioHash
        {
            get
            {
                if (this.idUser == 0) { return null; }
                if (this.Bio.Count == 0) { return null; }
                else 
                {
                    // Field order and bio list order (bioType, bioIndex from GetBio) both feed the
                    // hash, so changing either changes every BioHash.
                    StringBuilder stringBuilder = new StringBuilder(this.idUser.ToString());
                    foreach(bioInfo bio in this.Bio)
                    {
                        stringBuilder.Append(bio.bioType);
                        stringBuilder.Append(bio.bioIndex);
                        stringBuilder.Append(bio.nData1);
                        stringBuilder.Append(bio.sData1);
                        stringBuilder.Append(bio.nData2);
                        stringBuilder.Append(bio.sData2);
                    }
                    return common.SimpleMD5(stringBuilder.ToString());
                }
            }
        }
        public List<bioInfo> GetBio(Boolean refresh = true)
        {
            // Without refresh, a cached list is reused; only a never-loaded list forces a query.
            if ((!refresh) && (this._Bio != null)) { return this.Bio; }
            using(MySqlConnection cn = mysql.NewCN(false))
            {
                return GetBio(cn);
            }
        }
        public List<bioInfo> GetBio(MySqlConnection cn, Boolean refresh = true)
        {
            if ((!refresh) && (this._Bio != null)) { return this.Bio; }
            // Cleared first so that if the query throws, Bio reads as an empty list instead of the
            // stale one.
            this._Bio = null;

            List<bioInfo> temp = new List<bioInfo>();

            // Templates are keyed by the user number, not the database id.
            DataTable dt = mysql.FillDT("SELECT * FROM ts_users_bio WHERE idUser = @idUser ORDER BY bioType, bioIndex", cn, this.idUser);
            foreach (DataRow dr in dt.Rows)
            {
                temp.Add(new bioInfo(dr));
            }

            this._Bio = temp;
            return this.Bio;
        }
        public void SaveBio()
        {
            using (MySqlConnection cn = mysql.NewCN(false))
            {
                this.SaveBio(cn);
            }
        }
        public void SaveBio(MySqlConnection cn)
        {
            // Bio returns a new empty list when nothing was loaded, so saving before GetBio writes
            // nothing.
            foreach (bioInfo b in this.Bio)
            {
                b.Save(cn);
            }
        }


        /// <summary>
        /// controlla se esiste già un utente con quel numero
        /// </summary>
        /// <param name="id"></param>
        /// <returns>
        /// ritorna vero se esiste già un utente con quel numero, falso altrimenti
        /// </returns>
        public static bool CheckUserExists(int id, Boolean IsDatabaseID = false)
        {
            using(MySqlConnection cn = mysql.NewCN(false))
            {
                return CheckUserExists(id, cn, IsDatabaseID);
            }
        }
        public static bool CheckUserExists(int id, MySqlConnection cn, Boolean IsDatabaseID = false)
        {
            Boolean check = false;

            // IsDatabaseID chooses the column that is selected and filtered, so the lookup is by
            // database id or by user number.
            object result = mysql.Scalar($"SELECT {(IsDatabaseID ? "id" : "iduser")} FROM ts_users WHERE {(IsDatabaseID ? "id" : "idUser")} = {id}", cn);
            if (result != null) { check = true; }

            return check;
        }

        public static bool CheckUserExists(CTS_User User)
        {
            using (MySqlConnection cn = mysql.NewCN(false))
            {
                // This overload returns the negation of the connection overload: true here means
                // no other record uses this number.
                return !CheckUserExists(User, cn);
            }
        }
        public static bool CheckUserExists(CTS_User User, MySqlConnection cn)
        {
            Boolean check = false;

            // Looks for a different record (id not equal to this one) holding the same user
            // number, i.e. a duplicate on edit.
            object result = mysql.Scalar($"Select id FROM ts_users WHERE idUser = {User.idUser} And id <> {User.idUser_db}", cn);
            if (result != null) { check = true; }

            return check;
        }

        /// <summary>
        /// Saves the User and its rule profile to the database or creates a user if new
        /// </summary>
        /// <param name="result">Returns a UserSaveResult specifying the saving process result</param>
        /// <returns>Returns a Boolean true or false depending on the succesfulness of the saving process</returns>
        public bool Save(out UserSaveResult result, Boolean partial = false)
        {
            using(MySqlConnection cn = mysql.NewCN(false))
            {
                return this.Save(cn, out result, partial);
            }
        }
        public bool Save(MySqlConnection cn, out UserSaveResult result, Boolean partial = false)
        {
            result = UserSaveResult.undefined;
            // User numbers must lie in 1..999999; anything else is rejected before touching the
            // database.
            if (this.idUser <= 0 || this.idUser > 999999) { result = UserSaveResult.invalid_user_number; return false; }

            string sql = "";
            try
            {
                if (this.idUser_db == 0) //new user
                {
                    // A record without a database id may still exist under the same user number;
                    // loading it lets the save become an update instead of a duplicate insert.
                    CTS_User before = new CTS_User(this.idUser, false, cn);

                    //update dastabase id if needed
                    if (before.IsInitialized)
                    {
                        // Adopting the existing database id makes the branch below run an UPDATE
                        // on that record.
                        this.idUser_db = before.idUser_db;

                        // In partial mode empty incoming fields keep the stored value, while
                        // enabled, dates, department and the dept-plan rule are always taken from
                        // the stored record.
                        if (partial)
                        {
                            if (this.username.Length == 0 && before.username.Length != 0) { this.Username = before.Username; }
                            else if (this.Username.Length > 0 && before.Username.IndexOf(this.Username) >= 0) { this.Username = before.Username; }

                            if (this.Nome.Length == 0 && before.Nome.Length > 0) { this.Nome = before.Nome; }
                            if (this.Cognome.Length == 0 && before.Cognome.Length > 0) { this.Cognome = before.Cognome; }
                            if (this.Pwd.Length == 0 && before.Pwd.Length > 0) { this.Pwd = before.Pwd; }
                            if (this.Card.Length == 0 && before.Card.Length > 0) { this.Card = before.Card; }
                            if (this.sex.Length == 0 && before.sex.Length > 0) { this.sex = before.sex; }
                            if (this.email.Length == 0 && before.email.Length > 0) { this.email = before.email; }
                            if (this.tel1.Length == 0 && before.tel1.Length > 0) { this.tel1 = before.tel1; }
                            if (this.tel2.Length == 0 && before.tel2.Length > 0) { this.tel2 = before.tel2; }
                            if (this.nation.Length == 0 && before.nation.Length > 0) { this.nation = before.nation; }

                            if (this.CF.Length == 0 && before.CF.Length > 0) { this.CF = before.CF; }
                            if (this.code.Length == 0 && before.code.Length > 0) { this.code = before.code; }
                            if (this.company_code.Length == 0 && before.company_code.Length > 0) { this.company_code = before.company_code; }
                            if (this.tax_code.Length == 0 && before.tax_code.Length > 0) { this.tax_code = before.tax_code; }
                            if (this.bank_code.Length == 0 && before.bank_code.Length > 0) { this.bank_code = before.bank_code; }

                            this.enabled = before.enabled;
                            this.bDay = before.bDay;
                            this.dAssunzione = before.dAssunzione;

                            //rules
                            this.Rules.use_dept_plan = before.Rules.use_dept_plan;
                            this.idDept = before.idDept;
                        }
                    }
                }
                else //edit existing
                {
                    // An existing record may not take a user number already held by another
                    // record.
                    if (CheckUserExists(this, cn)) { result = UserSaveResult.creation_failed_alredy_exist; return false; }
                }

                bool ok = false;
                List<object> pars = null;

                if (this.idUser_db == 0)
                {
                    // Column order must match the parameter list below, which is bound by
                    // position.
                    sql = "INSERT INTO ts_users (idUser, Username, Card, Pwd, isAdmin, tzGroup, idDept, bDay, dAssunzione, Name_Last, Name_First, Sex, cf, code, company_code, tax_code, bank_code, specialty, Nation, Tel1, Tel2, Email, enabled, Pict)";
                    sql += " VALUES (@idUser, @Username, @card, @pwd, @isAdmin, @tzGroup, @idDept, @dNascita, @dAssunzione, @cognome, @nome, @sex, @cf, @code, @company_code, @tax_code, @bank_code, @specialty, @nation, @tel1, @tel2, @email, @enabled, @picture)";
                    pars = new List<object> { this.idUser, this.Username, this.Card, this.Pwd, this.isAdmin, this.tzGroup, this.idDept, this.bDay, this.dAssunzione, this.Cognome, this.Nome, this.sex, this.CF, this.code, this.company_code, this.tax_code, this.bank_code, this.specialty, this.nation, this.tel1, this.tel2, this.email, this.enabled, this.Pict };
                    
                    int lastInsert = mysql.Execute_ReturnInsert(sql, cn, pars);
                    // The rules row follows the new user.
                    if (lastInsert > 0) { this.idUser_db = lastInsert; this.Rules.db_user_index = lastInsert; this.Rules.Save(cn); }

                    ok = (this.idUser_db > 0);
                    if (ok) { result = UserSaveResult.success_created; }
                }
                else
                {
                    sql = "UPDATE ts_users SET";
                    sql += " idUser = @idUser";
                    sql += ", Username = @Username";
                    sql += ", Card = @card";
                    sql += ", Pwd = @pwd";
                    sql += ", isAdmin = @isAdmin";
                    sql += ", tzGroup = @tzGroup";
                    sql += ", Name_Last = @cognome";
                    sql += ", Name_First = @nome";
                    sql += ", enabled = @enabled";
                    sql += ", bDay = @dNascita";
                    sql += ", dAssunzione = @dAssunzione";
                    sql += ", idDept = @idDept";
                    sql += ", Sex = @sex";
                    sql += ", cf = @cf";
                    sql += ", code = @code";
                    sql += ", company_code = @company_code";
                    sql += ", tax_code = @tax_code";
                    sql += ", bank_code = @bank_code";
                    sql += ", specialty = @specialty";
                    sql += ", Nation = @nation";
                    sql += ", Tel1 = @tel1";
                    sql += ", Tel2 = @tel2";
                    sql += ", Email = @email";
                    // A null picture leaves the stored one untouched rather than clearing it.
                    if (this.Pict != null) { sql += ", Pict = @picture"; }
                    sql += " WHERE id = @idUser_db";

                    pars = new List<object> { this.idUser, this.Username, this.Card, this.Pwd, this.isAdmin, this.tzGroup, this.Cognome, this.Nome, this.enabled, this.bDay, this.dAssunzione, this.idDept, this.sex, this.CF, this.code, this.company_code, this.tax_code, this.bank_code, this.specialty, this.nation, this.tel1, this.tel2, this.email };
                    // The picture parameter is appended only when the SET clause has it, keeping
                    // positional binding aligned; idUser_db must stay last for the WHERE.
                    if (this.Pict != null) { pars.Add(this.Pict); };
                    pars.Add(this.idUser_db);

                    ok = mysql.Execute(sql, cn, pars);
                    if (ok)
                    {
                        result = UserSaveResult.success_edited;
                        // Always true here because this branch runs only with a non-zero database
                        // id.
                        if (this.IsInitialized)
                        {
                            this.Rules.Save(cn);
                        }
                    }
                }

                if (!ok)
                {
                    Console.WriteLine(string.Format("TS_User->Save[user number={0}]: Salvataggio FALLITO", this.idUser));
                    result = UserSaveResult.generic_error;
                    return false;
                }

                return ok;
            }
            catch (Exception ex)
            {
                result = UserSaveResult.generic_error;
                Console.WriteLine(string.Format("EX TS_User->Save[user_number={0}]: {1}", this.idUser, ex.Message));
                return false;
            }
        }

        public string GetCard(int max_length = 0)
        {
            // A card longer than max_length yields an empty string rather than being truncated; 0
            // means no limit.
            if (max_length == 0 || this.Card.Trim().Length <= max_length) return this.Card.Trim();
            else return "";
        }

        public void GetPict(MySqlConnection cn)
        {
            if (this.idUser_db > 0)
            {
                byte[] img = mysql.Scalar<byte[]>(cn,"SELECT Pict FROM ts_Users WHERE id = @id", this.idUser_db);
                if (img != null)
                { 
                    this.Pict = img;
                }
                else
                {
                    this.Pict = null;
                }
            }
        }

        public CTS_User Clone()
        {
           // Shallow copy: Rules, Bio, Pict and the lists are shared with the original.
           return (CTS_User)this.MemberwiseClone();
        }

        #endregion
    }

    public class TS_User_Rules
    {
        private int rls_id;                 //id univoco della regola per l'utente
        internal int db_user_index;
        public bool use_dept_plan = true;
        public bool use_dept_abs = true;

        public TS_User_Rules()
        {
            this.db_user_index = 0;
        }

        /// <summary>
        /// Legge una regola utente da riga di database
        /// </summary>
        /// <param name="Dr">riga dati estratta dalla query utenti</param>
        public TS_User_Rules(DataRow Dr)
        {
            // Reads the user's id column, so the rules row links to the user even when the joined
            // rules columns are NULL.
            this.db_user_index = Dr.Field<int>("id");   //db user index è l'indice dell'utente sul database, ovvero l'id che ha sul dataset in cui è contenuto. per gestire gli inserimenti e le cancellazioni di righe nel db
            //indice web della singola regola per utente
            this.rls_id = (common.IsDBNullOrNothing(Dr["rls_id"]) ? 0 : Dr.Field<int>("rls_id"));
            //regole
            this.use_dept_plan = ((common.IsDBNullOrNothing(Dr["rls_use_dept_plan"])) || (Dr["rls_use_dept_plan"].ToBool()));
            this.use_dept_abs = ((common.IsDBNullOrNothing(Dr["rls_use_dept_abs"])) || (Dr["rls_use_dept_abs"].ToBool()));
        }

        /// <summary>
        /// questo costruttore legge dal database la regola utente per quell'utente, o la inizializza
        /// </summary>
        public TS_User_Rules(int user_dbid, ref MySqlConnection conn)
        {
            this.db_user_index = user_dbid;
            if (this.db_user_index > 0)
            {
                MySqlDataReader dr = mysql.Reader("Select * FROM ts_users_rules WHERE rls_user_index = @rls_user_index LIMIT 1", conn, this.db_user_index);
                if (dr.IsValid())
                {
                    dr.Read();
                    this.rls_id = dr.GetInt32("rls_id");
                    this.use_dept_plan = ((common.IsDBNullOrNothing(dr["rls_use_dept_plan"])) || (dr.GetBoolean("rls_use_dept_plan")));
                    this.use_dept_abs = ((common.IsDBNullOrNothing(dr["rls_use_dept_abs"])) || (dr.GetBoolean("rls_use_dept_abs")));
                }
                dr.Close();
            }
        }

        public void Save()
        {
            using (MySqlConnection cn = mysql.NewCN(false))
            {
                this.Save(cn);
            }
        }
        public void Save(MySqlConnection cn)
        {
            // Nothing is saved for a user without a database id; rls_id 0 means insert, otherwise
            // update.
            if (this.db_user_index > 0)
            {
                if (this.rls_id > 0)
                {
                    mysql.Execute("UPDATE ts_users_rules Set rls_use_dept_plan = @use_d_plan, rls_use_dept_abs = @use_a_abs WHERE rls_id = @id", cn, this.use_dept_plan, this.use_dept_abs, this.rls_id);
                }
                else
                {
                    string sql = "INSERT INTO ts_users_rules (rls_user_index, rls_use_dept_plan, rls_use_dept_abs) VALUES (@user_index, @usedept, @use_a_abs)";
                    this.rls_id = mysql.Execute_ReturnInsert(sql, cn, this.db_user_index, this.use_dept_plan, this.use_dept_abs);
                }
            }
        }
    }

    public class web_request
    {
        public string sc_command;
        public string p;

        public web_request(string _sc_command)
        {
            this.sc_command = _sc_command.Trim();
            this.p = tsglobal.WebPW();
        }
    }
}
