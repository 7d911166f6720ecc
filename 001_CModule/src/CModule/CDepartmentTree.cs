/*
 * Builds an in-memory tree of CTS_Department nodes from the ts_depts table, then loads absences,
 * calendars, rounding rules and badge records onto the nodes of that tree. Each fill reads every
 * ts_depts row into a DataTable keyed on IdDept. It then links nodes upward through idUpDept until
 * department 1, or downward by selecting rows whose idUpDept is the current id, optionally loading
 * users per node. The later sections search or walk nodes already held in TopNodes, so a FillTree
 * call must come first, and several read TopNodes[0] directly. All database work shares SqlConn
 * and, through Comune.AsyncFunc, the SqlTask field.
 */
using System;
using System.Linq;
using System.Data;
using System.Collections.Generic;
using CModule.Classes.Moduli;
using telvetix;

namespace CModule
{
    public partial class CDepartmentTree : DataTree<CTS_Department>
    {
        /// <summary>
        /// Random 8-character string, set by both constructors.
        /// </summary>
        private string instance_name;
        /// <summary>
        /// Connection used by every query in this class and passed by reference to the node
        /// loaders. It is null when the second constructor is given SkipConnection = true.
        /// </summary>
        public Devart.Data.MySql.MySqlConnection SqlConn;
        /// <summary>
        /// Passed by reference to every Comune.AsyncFunc call, so all fill and record queries of
        /// one tree share this one task slot.
        /// </summary>
        private System.Threading.Tasks.Task SqlTask = null;
        private Dictionary<int, CTS_Department> DepartmentDictionary;
        /// <summary>
        /// True only after the first constructor. The finalizer reads it so that a connection owned
        /// by the caller is left open and undisposed. It keeps its default false for the second
        /// constructor, whose connection the tree disposes.
        /// </summary>
        private bool UsingExternalConnection;

        /// <summary>
        /// Takes a connection owned by the caller and makes sure it is open before returning. A
        /// closed connection is opened, a broken one is closed and reopened, and any other state,
        /// such as connecting or executing, is busy-waited on until it turns Open or
        /// Comune.STOP_ALL is set.
        /// </summary>
        public CDepartmentTree(ref Devart.Data.MySql.MySqlConnection conn)
        {
            instance_name = ToolKit.common.RandomString(8, false);
            UsingExternalConnection = true;
            SqlConn = conn;

            switch (SqlConn.State)
            {
                case ConnectionState.Closed:
                    SqlConn.Open();
                    break;
                case ConnectionState.Open:
                    break;
                case ConnectionState.Broken:
                    SqlConn.Close();
                    SqlConn.Open();
                    break;
                default:
                    // The loop has an empty body, so the calling thread spins until another party
                    // finishes with the connection. If STOP_ALL ends the wait, the constructor
                    // returns with a connection that may not be open.
                    while ( !Comune.STOP_ALL && SqlConn.State != ConnectionState.Open)
                    { }
                    break;
            }
        }

        /// <summary>
        /// Create tree object, however does NOT include the use of any single instance database connection to handle requests
        /// </summary>
        /// <param name="SkipConnection">DEFAULT=FALSE, avoid keeping a single database connection keps alive</param>
        public CDepartmentTree(bool SkipConnection = false)
        {
            // Creates its own connection through ToolKit.mysql.NewCN unless SkipConnection is set.
            // UsingExternalConnection keeps its default false, so the finalizer will close and
            // dispose this connection.
            instance_name = ToolKit.common.RandomString(8, false);
            if (!SkipConnection)
                SqlConn = ToolKit.mysql.NewCN(true);
            else
                SqlConn = null;
        }

        /// <summary>
        /// Create this departmetn tree, will fill the tree automatically.
        /// </summary>
        /// <param name="OriginDepartment"></param>
        /// <param name="DbDepartments"></param>
        private void FillTreeDepartments(DataTable DbDepartments, CTS_Department OriginDepartment, EFillDirection Direction, DTreeUserOptions UserOptions)
        {
            CTS_Department RetTopNode = null;
            // Upwards puts the root of the ancestor chain into TopNodes, and Downwards makes the
            // origin itself the top node. Both builds the ancestor chain and also fills the
            // origin's subtree, so the root carries the ancestors on the path plus the whole
            // subtree below the origin. Users are loaded only for nodes reached by the downward
            // walk, and for the origin in Downwards and Both; the upward chain gets none.
            switch (Direction)
            {
                case EFillDirection.Upwards:
                    RetTopNode = FillDepartmentsUp(OriginDepartment, DbDepartments);
                    TopNodes.Add(RetTopNode);
                    break;
                case EFillDirection.Downwards:
                    // In Downwards the origin's own users are loaded after its descendants, while
                    // FillDepartmentsDown loads each child's users before descending into it.
                    FillDepartmentsDown(ref OriginDepartment, DbDepartments, UserOptions);
                    if (UserOptions.FillUsers)
                        OriginDepartment.GetUsers(ref SqlConn, UserOptions);
                    TopNodes.Add(OriginDepartment);

                    break;
                case EFillDirection.Both:
                    RetTopNode = FillDepartmentsUp(OriginDepartment, DbDepartments);
                    if (UserOptions.FillUsers)
                        OriginDepartment.GetUsers(ref SqlConn, UserOptions);
                    // The origin is already linked as a SubNode of its parent at this point, so
                    // the subtree added below it here becomes reachable from RetTopNode.
                    FillDepartmentsDown(ref OriginDepartment, DbDepartments, UserOptions);
                    TopNodes.Add(RetTopNode);
                    break;
                default:
                    // Any other enum value, for example an unset one, throws instead of leaving
                    // the tree half built.
                    throw new Exception("Fill Direction Not Set");
            }
        }

        /// <summary>
        /// Scans upwards to fill department tree Internal use only
        /// </summary>
        private CTS_Department FillDepartmentsUp(CTS_Department MasterNode, DataTable DbDepartments)
        {
            // Department 1 is treated as the root. An origin that already is the root is returned
            // unchanged, with no parent.
            if (MasterNode.IdDept == 1)
                return MasterNode;

            // Single() throws InvalidOperationException when no row, or more than one, has the
            // parent id, so each ancestor must exist exactly once in ts_depts.
            DataRow DbDepts = DbDepartments.Select(String.Format("idDept = {0}", MasterNode.IdUpDept)).Single();
            CTS_Department UpperDept = new CTS_Department(DbDepts["idDept"].ToString(), DbDepts["DeptName"].ToString(), DbDepts["idUpDept"].ToString());
            CTS_Department LowerDept = null;

            UpperDept.SubNodes.Add(MasterNode);
            MasterNode.Parent = UpperDept;
            LowerDept = UpperDept;

            // Trace: origin 7 has IdUpDept 3, and 3 has IdUpDept 1. Before the loop, 3 holds 7.
            // The loop runs once because 3 > 1, creating 1 to hold 3. Then 1 is not > 1, so
            // department 1 is returned. Each ancestor holds only the single child on this path,
            // not its other children.
            while (UpperDept.IdDept > 1)
            {
                DbDepts = DbDepartments.Select(String.Format("idDept = {0}", LowerDept.IdUpDept)).Single();
                UpperDept = new CTS_Department(DbDepts["idDept"].ToString(), DbDepts["DeptName"].ToString(), DbDepts["idUpDept"].ToString());
                UpperDept.SubNodes.Add(LowerDept);
                LowerDept.Parent = UpperDept;
                LowerDept = UpperDept;
            }

            // Returns the topmost node created, which is the root whenever the chain reaches id 1.
            return LowerDept;
        }

        /// <summary>
        /// Recursively scans DOWNWARDS to reconstruct the department + users tree Internal use only
        /// </summary>
        private void FillDepartmentsDown(ref CTS_Department OriginDepartment, DataTable DbDepts, DTreeUserOptions UserOptions)
        {
            // Rows whose idUpDept equals the origin's id become its children. The walk is
            // depth-first, so each child's whole subtree is built before its next sibling. The
            // idUpDept links reached from the origin must not lead back to a node already on the
            // path, or the recursion never ends.
            foreach (DataRow DForEach in DbDepts.Select(String.Format("idUpDept = {0}", OriginDepartment.IdDept)))
            {
                CTS_Department NewSubNode = new CTS_Department(
                    DForEach["idDept"].ToString(),
                    DForEach["DeptName"].ToString(),
                    DForEach["idUpDept"].ToString());

                NewSubNode.Parent = OriginDepartment;
                if (UserOptions.FillUsers)
                    NewSubNode.GetUsers(ref SqlConn, UserOptions);      // Get users, conditionally
                FillDepartmentsDown(ref NewSubNode, DbDepts, UserOptions);  // Get department for this new subnode
                // Within this walk a child is attached only after its users and its own subtree
                // are loaded.
                OriginDepartment.SubNodes.Add(NewSubNode);              // ADD this new node to the orginal department's subnodes
            }
        }
    }

    // Old Fill Methods
    public partial class CDepartmentTree : DataTree<CTS_Department>
    {
        /// <summary>
        /// Id of the department whose subtree is shown; 1 means every node is visible.
        /// </summary>
        public int HighestVisibileDepartment
        {
            get { return _HighestVisibileDepartment; }
            set
            {
                // Setting it re-applies visibility at once over the current tree, so it can change
                // after a fill without refilling.
                _HighestVisibileDepartment = value;
                SetDeptVisible();
            }
        }
        private int _HighestVisibileDepartment = 1;

        /// <summary>
        /// <para>Fill the department tree with the default options (users will be included)</para>
        /// </summary>
        /// <param name="ISel">User Selection</param>
        /// <param name="Direction">Direction of filling downwards or upwards</param>
        public void FillTree(Interfaces.IUserDept ISel, EFillDirection Direction)
        {
            // Users are loaded for every department reached downward.
            FillTree(ISel, Direction, new DTreeUserOptions(true));
        }

        /// <summary>
        ///  <para>Fills the department graph</para>
        /// </summary>
        /// <param name="ISel">User selection</param>
        /// <param name="Direction">Fill direction</param>
        /// <param name="UserOptions">User options for filling (ex: users, admin user attached to department)</param>
        public void FillTree(Interfaces.IUserDept ISel, EFillDirection Direction, DTreeUserOptions UserOptions)
        {
            // Previous top nodes are dropped, so the tree holds only this selection.
            TopNodes.Clear();
            // A minimal selection carries only an id and a type, so its nodes are built from the
            // database by id. A full user object is always filled upward from the user's
            // department, whatever Direction and UserOptions say. A full department object becomes
            // the origin node itself.
            if (ISel.IsMinimal)
                Helper_FillTree(ISel.id, ISel.type, Direction, UserOptions);
            else if (ISel.type == UserDeptType.User)
                Helper_FillTree(ISel as CTS_User);
            else if (ISel.type == UserDeptType.Dept)
                Helper_FillTree(ISel as CTS_Department, Direction, UserOptions);
            else
                Helper_FillTree(ISel.id, ISel.type, Direction, UserOptions);
            SetDeptVisible();
        }

        /// <summary>
        /// Unlike the other public overloads, this one neither clears TopNodes nor re-applies
        /// visibility, so its result is added next to any top nodes already present.
        /// </summary>
        public void FillTree(int id, UserDeptType type, EFillDirection Direction, DTreeUserOptions UserOptions)
            => Helper_FillTree(id, type, Direction, UserOptions);

        /// <summary>
        /// With FillUsers false only departments are built.
        /// </summary>
        public void FillTree(bool FillUsers)
            => FillTree(new DTreeUserOptions(FillUsers));

        // Note this is a public method!
        public override void FillTree()
        {
            FillTree(new DTreeUserOptions(true));
        }

        /// <summary>
        /// Always fills downwards from department 1, which must exist in ts_depts, in place of the
        /// previous top nodes. If it does not exist, the tree is left empty.
        /// </summary>
        public override void FillTree(DTreeUserOptions UserOptions)
        {
            TopNodes.Clear();
            Helper_FillTree(1, UserDeptType.Dept, EFillDirection.Downwards, UserOptions);
            SetDeptVisible();
        }

        private void Helper_FillTree(int idDeptUser, UserDeptType idType, EFillDirection Direction, DTreeUserOptions UserOptions)
        {
            // Every department row is read once and the links are made in memory, so one query
            // serves a tree of any depth.
            string DeptsQuery =
                "SELECT IdDept,DeptName,IdUpDept FROM ts_depts;";

            DataTable AllDeptsTable = Comune.AsyncFunc(ref SqlTask, () =>
            {
                DataTable dt = ToolKit.mysql.FillDT(DeptsQuery, SqlConn);
                // The key on IdDept lets Rows.Find look a department up by its id. Indexers such
                // as "idDept" still resolve because DataColumnCollection lookup falls back to a
                // case-insensitive match.
                dt.PrimaryKey = new DataColumn[1] { dt.Columns["IdDept"] };
                return dt;
            });

            if (idType == UserDeptType.Dept)
            {
                DataRow TopDbDept = AllDeptsTable.Rows.Find(idDeptUser);
                // An unknown id adds nothing; the FillTree callers have already cleared TopNodes,
                // so the tree stays empty.
                if (TopDbDept == null)
                    return;
                CTS_Department TopDept = new CTS_Department(TopDbDept["idDept"].ToString(), TopDbDept["DeptName"].ToString(), TopDbDept["idUpDept"].ToString());
                this.FillTreeDepartments(AllDeptsTable, TopDept, Direction, UserOptions);
            }
            else if (idType == UserDeptType.User)
            {
                // A user has no subtree below it, so only Upwards or Both are accepted.
                if (Direction == EFillDirection.Downwards)
                    throw new Exception("UserCan't be filled \"down\" use up");

                // The user is loaded from the database by id on the tree's connection, and its
                // idDept chooses the starting department.
                CTS_User SelectedUser = new CTS_User(idDeptUser, true, SqlConn);
                DataRow UserDeptRoot = AllDeptsTable.Rows.Find(SelectedUser.idDept);
                if (UserDeptRoot == null)
                    return;

                CTS_Department NewSubNode = new CTS_Department(UserDeptRoot["idDept"].ToString(), UserDeptRoot["DeptName"].ToString(), UserDeptRoot["idUpDept"].ToString());
                // Example: with HighestVisibileDepartment 4 and the user in department 4 this is
                // true. The overloads that call SetDeptVisible afterwards overwrite it.
                NewSubNode.IsVisible = HighestVisibileDepartment == NewSubNode.IdDept;
                NewSubNode.Users.Add(SelectedUser);
                // No other users are loaded, whatever was passed in: the tree holds this user only.
                this.FillTreeDepartments(AllDeptsTable, NewSubNode, Direction, new DTreeUserOptions(false));
            }
            else
                throw new Exception("No type UserDeptType set, please pass ID of user or department and the TYPE");
        }

        /// <summary>
        /// Public, and it does not clear TopNodes itself; FillTree clears them before calling it.
        /// </summary>
        public void Helper_FillTree(CTS_User SingleUser)
        {
            string DeptsQuery =
                "SELECT idDept,Deptname,IdUpDept FROM ts_depts;";

            DataTable AllDepts = Comune.AsyncFunc(ref SqlTask, () =>
            {
                DataTable dt = ToolKit.mysql.FillDT(DeptsQuery, this.SqlConn);
                dt.PrimaryKey = new DataColumn[1] { dt.Columns["IdDept"] };
                return dt;
            });

            // The department is found by the user's own idDept, and the passed user object becomes
            // its only user.
            DataRow DbDepts = AllDepts.Rows.Find(SingleUser.idDept);
            CTS_Department Department = new CTS_Department(DbDepts["IdDept"].ToString(), DbDepts["DeptName"].ToString(), DbDepts["IdUpDept"].ToString());
            Department.Users.Add(SingleUser);
            // Always upward with users off, so the tree is just the chain from the user's
            // department to the root, holding this one user.
            FillTreeDepartments(AllDepts, Department, EFillDirection.Upwards, new DTreeUserOptions(false));
        }

        /// <summary>
        /// The caller's department object itself is the origin. For an upward fill, its IdUpDept
        /// must be found in ts_depts, because FillDepartmentsUp selects each parent row by id.
        /// </summary>
        public void Helper_FillTree(CTS_Department OriginDepartment, EFillDirection Direction, DTreeUserOptions UserOptions)
        {
            string DeptsQuery =
               "SELECT idDept,Deptname,IdUpDept FROM ts_depts;";

            DataTable AllDepts = Comune.AsyncFunc(ref SqlTask, () =>
            {
                DataTable dt = ToolKit.mysql.FillDT(DeptsQuery, this.SqlConn);
                dt.PrimaryKey = new DataColumn[1] { dt.Columns["IdDept"] };
                return dt;
            });

            FillTreeDepartments(AllDepts, OriginDepartment, Direction, UserOptions);
        }

        public void SetDeptVisible()
        {
            // First pass: every node becomes visible when the threshold is 1, and hidden
            // otherwise.
            foreach (CTS_Department dept in ListAllNodes)
                dept.IsVisible = HighestVisibileDepartment == 1;
            if (HighestVisibileDepartment == 1)
                return;

            // Second pass for other thresholds. Example: with 5, every node is hidden, then
            // department 5 and all nodes under it are shown. If no node has id 5, everything stays
            // hidden.
            CTS_Department MaxDept = Find(d => d.IdDept == HighestVisibileDepartment);
            if (MaxDept == null)
                return;
            MaxDept.IsVisible = true;
            MaxDept.RecurseDown(d => d.IsVisible = true);
        }
    }

    // Preesence/Absence/Schedule/Calendars
    public partial class CDepartmentTree : DataTree<CTS_Department>
    {
        public void FillAbsences(DateTime Date1, DateTime Date2)
        {
            // Visits every node through ForEach. Each department's absences are loaded on the tree
            // connection, then those of each of its users.
            ForEach(Dept =>
            {
                Dept.FillAbsences(ref this.SqlConn, Date1, Date2);
                foreach (CTS_User user in Dept.Users)
                    user.FillAbsences(Date1, Date2);
            });
        }

        /// <summary>
        /// Populate a single user (selection) absences
        /// </summary>
        public void FillAbcenses(Interfaces.IUserDept ISel, DateTime Date1, DateTime Date2)
        {
            // The selection must already be in the tree: a minimal one is found by id, a full one
            // by reference. Otherwise this throws before anything is loaded.
            if (ISel.type == UserDeptType.Dept)
            {
                CTS_Department Dept;
                if (ISel.IsMinimal)
                {
                    Dept = Find(d => d.IdDept == ISel.id);
                    if (Dept == null)
                        throw new Exception("Department ID was not found");
                }
                else
                {
                    Dept = ISel as CTS_Department;
                    if (Find(d => d == Dept) == null)
                        throw new Exception("Deparment was not part of tree");
                }

                // Loads only this department's own absences, not its ancestors' or its users'.
                Dept.FillAbsences(ref this.SqlConn, Date1, Date2);
            }
            else
            {
                CTS_User User = null;
                CTS_Department Dept = null;
                if (ISel.IsMinimal)
                {
                    // The predicate stores the matched user in User as a side effect, so one
                    // search yields both the user and the department that holds it.
                    Dept = Find(d => {
                        foreach (CTS_User user in d.Users)
                            if (user.idUser_db == ISel.id)
                            {
                                User = user;
                                return true;
                            }
                        return false;
                        }
                    );
                    if (Dept == null)
                        throw new Exception("UserID is not inside tree");
                }
                else
                {
                    // A full user must be the same object that sits in the tree; another instance
                    // with the same id is rejected.
                    User = ISel as CTS_User;
                    Dept = Find(d =>
                    {
                        foreach (CTS_User user in d.Users)
                            if (user == User)
                                return true;
                        return false;
                    });

                    if (Dept == null)
                        throw new Exception("User is not inside tree");
                }

                // Loads the user's absences, then only those of the department directly holding
                // it; ancestors are not loaded here.
                User.FillAbsences(SqlConn, Date1, Date2);
                Dept.FillAbsences(ref this.SqlConn, Date1, Date2);
            }
        }

        public List<Classes.Presence.CUserSchedulesEx> GetAbsences(CTS_Department Dept, DateTime Date1, DateTime Date2)
        {
            // Adds the department's own absences, then each ancestor's through Parent up to the
            // root. It reads only what earlier FillAbsences calls stored and loads nothing.
            List<Classes.Presence.CUserSchedulesEx> RetList = new List<Classes.Presence.CUserSchedulesEx>();
            RetList.AddRange(Dept.Absences);
            Dept = Dept.Parent;
            while (Dept != null)
            {
                RetList.AddRange(Dept.Absences);
                Dept = Dept.Parent;
            }
            return RetList;
        }

        public List<Classes.Presence.CUserSchedulesEx> GetAbsences(CTS_User Utente, DateTime Date1, DateTime Date2)
        {
            List<Classes.Presence.CUserSchedulesEx> RetExList = new List<Classes.Presence.CUserSchedulesEx>();
            // Find user
            CTS_Department UserDepartment = null;
            // Matches on idUser_db, so a separate CTS_User with the same database id finds the
            // tree's copy, and that copy's absences are added. The predicate records the
            // department as a side effect.
            Find(
                delegate (CTS_Department TNode)
                {
                    foreach (CTS_User User in TNode.Users)
                    {
                        if (User.idUser_db == Utente.idUser_db)
                        {
                            UserDepartment = TNode;
                            RetExList.AddRange(User.Absences);
                            return true;
                        }
                    }
                    return false;
                }
                );
            // A user absent from the tree gives an empty list rather than an exception.
            if (UserDepartment == null)
                return RetExList;
            // Department absences from the user's department upward are added only when the passed
            // user's Rules.use_dept_abs is set; the rules read are Utente's, not the tree copy's.
            if (Utente.Rules.use_dept_abs)
            {
                UserDepartment.RecurseUp(delegate (CTS_Department d)
                {
                    RetExList.AddRange(d.Absences);
                });
            }
            return RetExList;
        }

        public List<Classes.Presence.CUserSchedulesEx> GetAbsences(DateTime Date1, DateTime Date2)
        {
            List<Classes.Presence.CUserSchedulesEx> RetExList = new List<Classes.Presence.CUserSchedulesEx>();
            
            // Flattens every department's absences and every user's into one list, in the order
            // ForEach visits the nodes.
            ForEach(delegate (CTS_Department Dept) {
                RetExList.AddRange(Dept.Absences);
                foreach(CTS_User user in Dept.Users)
                    RetExList.AddRange(user.Absences);
            });
            return RetExList;
        }
    }

    // GetUsers
    public partial class CDepartmentTree : DataTree<CTS_Department>
    {
        /// <summary>
        /// Get the ENTIRE user tree
        /// </summary>
        /// <param name="GetInactive">Optional: Whether we should include inactive users</param>
        /// <returns>List of CTS_Users</returns>
        public List<CTS_User> GetUsers(bool GetInactive = false)
        {
            List<CTS_User> RetUserList = new List<CTS_User>();
            // Reads only the subtree of the first top node, so TopNodes must not be empty; any
            // other top nodes are ignored.
            TopNodes[0].RecurseDown(delegate (CTS_Department x)
            {
                // The non-short-circuit | on two bools always keeps enabled users, and keeps
                // disabled ones only when GetInactive is true.
                RetUserList.AddRange(x.Users.Where(u => u.enabled | GetInactive));
            });
            // Sorted by full name, then idUser; lists of zero or one entry are returned as built.
            if (RetUserList.Count > 1)
                return RetUserList.OrderBy(x => x.GetFullName).ThenBy(x => x.idUser).ToList();
            else
                return RetUserList;
        }

        /// <summary>
        /// Get Users of this Deparmte or User's department (access by ID or EmulatedObject)
        /// </summary>
        /// <param name="ISel">Object interface to select</param>
        /// <param name="GetInactive">Optional: Whether we should include inactive users</param>
        /// <returns>List of CTS_Users</returns>
        public List<CTS_User> GetUsers(Interfaces.IUserDept ISel, bool GetInactive = false)
        {
            List<CTS_User> RetUserList = new List<CTS_User>();
            // A department selection collects users from that department and every node under it.
            // A user selection returns just that user, after checking it sits in the department
            // matching its idDept.
            if (ISel.type == UserDeptType.Dept)
            {
                CTS_Department Dept;
                if (ISel.IsMinimal)
                {
                    Dept = Find(d => d.IdDept == ISel.id);
                }
                else
                {
                    Dept = ISel as CTS_Department;
                    if (Find(d => d == Dept) == null)
                        throw new Exception("Deparment is not part of department tree");
                }
                Dept.RecurseDown(delegate (CTS_Department x)
                {
                    RetUserList.AddRange(x.Users.Where(u => u.enabled | GetInactive));
                });
            }
            else
            {
                CTS_User User = ISel as CTS_User;
                CTS_Department Department = Find(d => d.IdDept == User.idDept);
                if (Department == null)
                    throw new Exception("User's Department is not part of the tree");

                // Membership is by reference, so another instance with the same id fails this
                // check.
                if (Department.Users.Find(u => u == User) == null)
                    throw new Exception("User is not part of the tree");
                RetUserList.Add(User);
            }

            if (RetUserList.Count > 1)
                return RetUserList.OrderBy(x => x.GetFullName).ThenBy(x => x.idUser).ToList();
            else
                return RetUserList;
        }
    }

    // Calendars 
    public partial class CDepartmentTree : DataTree<CTS_Department>
    {
        public void FillCalendars(DateTime DateStart, DateTime DateEnd)
        {
            // Under each top node, every department's calendars are loaded, then each of its
            // users' calendars.
            foreach (CTS_Department top in TopNodes)
            {
                top.RecurseDown(delegate (CTS_Department dd)
                {
                    dd.FillCalendars(SqlConn, DateStart, DateEnd);
                    foreach (CTS_User u in dd.Users)
                    {
                        u.FillCalendars(SqlConn, DateStart, DateEnd);
                        foreach (Classes.Presence.CTS_Calendar c in u.Calendars)
                            c.Order = dd.IdDept + 1; // User override
                    }
                });
            }
        }

        public void FillCalendars(Interfaces.IUserDept ISel, DateTime DateStart, DateTime DateEnd)
        {
            // The selection is checked against the tree first, exactly as in FillAbcenses, and
            // throws if it is missing.
            if (ISel.type == UserDeptType.Dept)
            {
                CTS_Department Dept;
                if (ISel.IsMinimal)
                {
                    Dept = Find(d => d.IdDept == ISel.id);     // Select by PK
                    if (Dept == null)
                        throw new Exception("DepartmentID was not found");
                }
                else
                {
                    Dept = ISel as CTS_Department;
                    if (Find(d => d == Dept) == null)       // Check whether the user is visible here
                        throw new Exception("Deparment is not part of department tree");
                }
                // Loads calendars for the departments RecurseUp visits from here, which are the
                // ones GetCalendars later collects from.
                Dept.RecurseUp(delegate (CTS_Department d)
                {
                    d.FillCalendars(SqlConn, DateStart, DateEnd);
                });
            }
            else
            {
                CTS_User User = null;
                CTS_Department Dept = null;
                if (ISel.IsMinimal)
                {
                    Dept = Find(d =>
                    {
                        foreach (CTS_User u in d.Users)
                            if (u.idUser_db == ISel.id)
                            {
                                User = u;
                                return true;
                            }
                        return false;
                    });
                    if (Dept == null)
                        throw new Exception("UserID is not inside tree");
                }
                else
                {
                    User = ISel as CTS_User;
                    Dept = Find(d =>
                    {
                        foreach (CTS_User u in d.Users)
                            if (u == User)
                                return true;
                        return false;
                    });
                    if (Dept == null)
                        throw new Exception("User is not inside tree");
                }

                // The user's calendars keep the Order they were loaded with, unlike the whole-tree
                // fill, which sets it.
                User.FillCalendars(SqlConn, DateStart, DateEnd);
                // Get Department Calendar
                Dept.RecurseUp(delegate (CTS_Department d)
                {
                    d.FillCalendars(SqlConn, DateStart, DateEnd);
                });
            }
        }

        /// <summary>
        /// Create a list of all wokr calendar for USER
        /// </summary>
        /// <param name="user">pass reference of the USER object</param>
        /// <param name="DateStart">Start of period</param>
        /// <param name="DateEnd">End of period</param>
        /// <returns></returns>
        public List<Classes.Presence.CTS_Calendar> GetCalendars(CTS_User User, DateTime DateStart, DateTime DateEnd)
        {
            List<Classes.Presence.CTS_Calendar> RetCalendarList = new List<Classes.Presence.CTS_Calendar>();

            // Matches on idUser, not idUser_db as the absence and selection lookups do. It throws
            // if no department holds such a user.
            CTS_Department NodeDepartment = Find(TNode => TNode.Users.Where(x => x.idUser == User.idUser).Any());
            if (NodeDepartment == null)
                throw new Exception("User noes not exist");
            // A user whose Calendars were never filled contributes nothing.
            if (User.Calendars != null)
                RetCalendarList.AddRange(User.Calendars);
            // When use_dept_plan is off, only the user's own calendars are returned. Otherwise the
            // department calendars are appended after them.
            if (!User.Rules.use_dept_plan)
                return RetCalendarList;
            NodeDepartment.RecurseUp(x => RetCalendarList.AddRange(x.Calendars));
            return RetCalendarList;
        }

        /// <summary>
        /// Create a list of all wokr calendar for DEPT
        /// </summary>
        /// <param name="Department">Pass reference of the DEPT object</param>
        /// <param name="DateStart">Start of period</param>
        /// <param name="DateEnd">End of period</param>
        /// <returns></returns>
        public List<Classes.Presence.CTS_Calendar> GetCalendars(CTS_Department Department, DateTime DateStartm, DateTime DateEnd)
        {
            List<Classes.Presence.CTS_Calendar> RetCalendars = new List<Classes.Presence.CTS_Calendar>();
            // Every department RecurseUp visits must have had FillCalendars run, because AddRange
            // throws on a null Calendars list.
            Department.RecurseUp(x => RetCalendars.AddRange(x.Calendars));
            return RetCalendars;
        }
    }

    // Records
    public partial class CDepartmentTree : DataTree<CTS_Department>
    {
        private void CheckUserDeptSelctionIsValid(Interfaces.IUserDept ISel)
        {
            // Throws unless the selection is in the tree. Minimal departments match by IdDept and
            // minimal users by idUser_db; full objects match by reference.
            if (ISel.type == UserDeptType.Dept)
            {
                CTS_Department Dept;
                if (ISel.IsMinimal)
                {
                    Dept = Find(d => d.IdDept == ISel.id);
                    if (Dept == null)
                        throw new Exception("DepartmentID Was not found");
                }
                else
                {
                    Dept = ISel as CTS_Department;
                    if (Find(d => d == Dept) == null)
                        throw new Exception("Department was not part of tree");
                }
            }
            else
            {
                CTS_User User = null;
                if (ISel.IsMinimal)
                {
                    if (Find(d =>
                    {
                        foreach (CTS_User u in d.Users)
                            if (u.idUser_db == ISel.id)
                            {
                                User = u;
                                return true;
                            }
                        return false;
                    }) == null)
                        throw new Exception("UserID is not inside tree");
                }
                else
                {
                    User = ISel as CTS_User;
                    if (Find(d =>
                    {
                        foreach (CTS_User u in d.Users)
                            if (u == User)
                                return true;
                        return false;
                    }) == null)
                        throw new Exception("User is not inside tree");
                }
            }
        }

        /// <summary>
        /// Return a list of ALL RECORDS or BADGES of all the users, in a certain period
        /// </summary>
        /// <param name="PeriodStart">Range (start) inclusive, pass a datetime with ONLY YEAR, DAY, MONTH to include the entire day inclusive</param>
        /// <param name="PeriodEnd">Range (end) inclusive, pass a datetime with ONLY YEAR, DAY, MONTH to include the entire day inclussive</param>
        /// <param name="Selection">Records and/or badges</param>
        /// <returns></returns>
        public List<TS_Record> GetRecords(DateTime PeriodStart, DateTime PeriodEnd, RecordDirections Selection, RecordExtraInformation ExtraData)
            => GetRecords(TopNodes[0], PeriodStart, PeriodEnd, Selection, ExtraData);

        /// <summary>
        /// Return a list of ALL RECORDS or BADGES of all the users, in a certain period
        /// </summary>
        /// <param name="PeriodStart">Range (start) inclusive, pass a datetime with ONLY YEAR, DAY, MONTH to include the entire day inclusive</param>
        /// <param name="PeriodEnd">Range (end) inclusive, pass a datetime with ONLY YEAR, DAY, MONTH to include the entire day inclussive</param>
        /// <param name="Selection">Records and/or badges</param>
        /// <returns></returns>
        public List<TS_Record> GetRecords(Interfaces.IUserDept ISel, DateTime PeriodStart, DateTime PeriodEnd, RecordDirections Selection, RecordExtraInformation ExtraData)
        {
            // Check whether it can access the departmetn/user
            CheckUserDeptSelctionIsValid(ISel);
            // Continue
            List<TS_Record> RetList = new List<TS_Record>();        // retrn type
            // The query text depends on the selection, record kind and extra columns. The period
            // bounds go to FillDT as two separate arguments rather than into the string.
            string QueryString = Classes.Database.QueryBuilder.Helper_GetRecordsQuery(ISel, Selection, ExtraData);
            // Each bound is formatted to the second as yyyy-MM-dd HH:mm:ss, so a DateTime with no
            // time part sends 00:00:00.
            DataTable WorkingTable = Comune.AsyncFunc(ref SqlTask, () => ToolKit.mysql.FillDT(QueryString, SqlConn, PeriodStart.ToString("yyyy-MM-dd HH:mm:ss"), PeriodEnd.ToString("yyyy-MM-dd HH:mm:ss")));

            foreach (DataRow R in WorkingTable.Rows)
            {
                TS_Record tRecord = new TS_Record();
                tRecord.FillFromDR(R, ExtraData);
                RetList.Add(tRecord);
                // When STOP_ALL is set, the loop ends after adding the current row, and the
                // partial list is returned rather than an exception.
                if (Comune.STOP_ALL)
                    break;
            }
            // The table is disposed once every row read has been copied into a TS_Record.
            WorkingTable.Dispose();
            WorkingTable = null;
            return RetList;
        }

        /// <summary>
        /// Return a Dictionary of lists of TS_Records, divded by user.
        /// If extra data is included, datatables will only contain info requested, EG if shift is included only user shifts will be included. If all 3 are included 3 datatables will be inside.
        /// </summary>
        /// <param name="PeriodoStart">Period, start</param>
        /// <param name="PeriodoEnd">Period, end</param>
        /// <param name="Selection">Single badges, oor records</param>
        /// <param name="ExtraData">Include department/shifts/jus hours</param>
        /// <returns></returns>
        public Dictionary<int, List<TS_Record>> GetRecordsDividedByUser(DateTime PeriodoStart, DateTime PeriodoEnd, RecordDirections Selection, RecordExtraInformation ExtraData)
            => GetRecordsDividedByUser(TopNodes[0], PeriodoStart, PeriodoEnd, Selection, ExtraData);

        /// <summary>
        /// Return a Dictionary of lists of TS_Records, divded by user.
        /// If extra data is included, datatables will only contain info requested, EG if shift is included only user shifts will be included. If all 3 are included 3 datatables will be inside.
        /// </summary>
        /// <param name="PeriodoStart">Period, start</param>
        /// <param name="PeriodoEnd">Period, end</param>
        /// <param name="Selection">Single badges, oor records</param>
        /// <param name="ExtraData">Include department/shifts/jus hours</param>
        /// <returns></returns>
        public Dictionary<int, List<TS_Record>> GetRecordsDividedByUser(Interfaces.IUserDept ISel, DateTime PeriodoStart, DateTime PeriodoEnd, RecordDirections Selection, RecordExtraInformation ExtraData)
        {
            // The same membership check as GetRecords, so a selection outside the tree throws
            // before querying.
            CheckUserDeptSelctionIsValid(ISel);
            Dictionary<int, List<TS_Record>> RetDictionary = new Dictionary<int, List<TS_Record>>();
            string QueryString = Classes.Database.QueryBuilder.Helper_GetRecordsQuery(ISel, Selection, ExtraData);
            DataTable WorkingTable = Comune.AsyncFunc(ref SqlTask, () => ToolKit.mysql.FillDT(QueryString, SqlConn, PeriodoStart.ToString("yyyy-MM-dd HH:mm:ss"), PeriodoEnd.ToString("yyyy-MM-dd HH:mm:ss")));

            foreach (DataRow R in WorkingTable.Rows)
            {
                TS_Record tRecord = new TS_Record();
                tRecord.FillFromDR(R, ExtraData);
                // Example: rows for users 3, 5, 3 give {3: [first, third], 5: [second]}; each list
                // keeps the query's row order.
                if (!RetDictionary.ContainsKey(tRecord.idUser))
                    RetDictionary[tRecord.idUser] = new List<TS_Record>();
                RetDictionary[tRecord.idUser].Add(tRecord);
                if (Comune.STOP_ALL)
                    break;
            }
            WorkingTable.Dispose();
            WorkingTable = null;
            return RetDictionary;
        }
    }

    // Rules 
    public partial class CDepartmentTree : DataTree<CTS_Department>
    {
        /// <summary>
        /// Fill for all users the rounding user rules, if user does not have a set rule it uses department's if it does not have a set rule it uses global
        /// </summary>
        public void FillRules()
        {
            // Under every top node, each department's rounding rule is loaded by IdDept with the
            // department type code, and each user's by idUser_db with the user type code,
            // replacing any earlier value.
            foreach (CTS_Department TLevelOne in TopNodes) // Iterate on TOP levels
            {
                TLevelOne.RecurseDown(delegate (CTS_Department x)
                {
                    x.RoundRules = new Classes.Database.CTS_Rule(Classes.Database.ETS_Rules_Code.Rounding, x.IdDept, (int)UserDeptType.Dept, SqlConn);
                    foreach (CTS_User user in x.Users)
                        user.RoundRules = new Classes.Database.CTS_Rule(Classes.Database.ETS_Rules_Code.Rounding, user.idUser_db, (int)UserDeptType.User, SqlConn);
                });
            }
        }

        /// <summary>
        /// FIll by select only parents/users that are needed
        /// </summary>
        /// <param name="Subject"></param>
        public void FillRules(Interfaces.IUserDept Subject)
        {
            CTS_Department Parent = null;

            if (Subject.type == UserDeptType.User)
            {
                CTS_User User = Subject as CTS_User;
                // The user must be the same object held in the tree. Its own rule is loaded, then
                // the rules of the departments RecurseUp visits from its department.
                Parent = Find(TNode => TNode.Users.Any(x => User == x));
                if (User == null)
                    throw new Exception("User does not exist in tree");
                User.RoundRules = new Classes.Database.CTS_Rule(Classes.Database.ETS_Rules_Code.Rounding, User.idUser_db, (int)UserDeptType.User, SqlConn);
            }
            else
                Parent = Find(x => x == Subject);

            if (Parent == null)
                throw new Exception("Department does not exist id tree");
            Parent.RecurseUp(x => x.RoundRules = new Classes.Database.CTS_Rule(Classes.Database.ETS_Rules_Code.Rounding, x.IdDept, (int)UserDeptType.Dept, SqlConn));
        }

        /// <summary>
        /// <para>Returns the rule of user (or department if no user rule defiend)</para>
        /// </summary>
        /// <param name="Subject"></param>
        /// <returns></returns>
        public Classes.Database.CTS_Rule GetRules(Interfaces.IUserDept Subject)
        {
            CTS_Department Parent = null;

            if (Subject.type == UserDeptType.User)
            {
                CTS_User user = null;
                // The Where predicate stores the matching user while testing, so the search yields
                // the user and its department together; matching is by idUser_db.
                Parent = Find(TNode => TNode.Users.Where(x =>
                {
                    bool res = x.idUser_db == Subject.id;
                    if (res)
                        user = x;
                    return res;
                }).Any());
                if (user == null)
                    throw new Exception("User does not exist in tree");
                // The user's own rule wins when it exists. RoundRules must have been loaded by
                // FillRules first, because exist is read directly.
                if (user.RoundRules.exist)
                    return user.RoundRules;
            }
            else
                Parent = Find(TNode => TNode.IdDept == Subject.id);

            if (Parent == null)
                throw new Exception("Deparmetn does not exist");
            Classes.Database.CTS_Rule DeptRule = null;
            // The callback keeps the rule of the first department whose rule exists and returns
            // true there. If no visited department has one, null is returned.
            Parent.RecurseUp(x =>
            {
                if (x.RoundRules.exist)
                {
                    DeptRule = x.RoundRules;
                    return true;
                }
                return false;
            });
            return DeptRule;
        }
    }

    // DISP
    public partial class CDepartmentTree : DataTree<CTS_Department>
    {
        ~CDepartmentTree()
        {
            // Acts only on a connection the tree created itself. It busy-waits while that
            // connection is fetching or executing, then closes and disposes it.
            if (SqlConn != null && !UsingExternalConnection)
            {
                if (SqlConn.State != ConnectionState.Closed)
                {
                    do { } while (SqlConn.State == ConnectionState.Fetching || SqlConn.State == ConnectionState.Executing);
                    SqlConn.Close();
                }
                SqlConn.Dispose();
                SqlConn = null;
            }
        }
    }


    #region NOT FILLING
    public partial class CDepartmentTree : DataTree<CTS_Department>
    {
        public Dictionary<int, string> GetDepatmentsNames()
        {
            Dictionary<int, string> DepartmentNames = new Dictionary<int, string>();
            // Lists only the first top node's subtree. Dictionary.Add throws ArgumentException if
            // the same IdDept appears twice there.
            TopNodes[0].RecurseDown(delegate (CTS_Department x) { DepartmentNames.Add(x.IdDept, x.DeptName); });
            return DepartmentNames;
        }
    }
    #endregion
}
