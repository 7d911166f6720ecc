/*
 * Wraps an area-tree item in a tree node that holds four integer lists of user and department
 * associations and stores them in ts_areadev_associations. Any add or remove on a list sets the
 * associations-changed flag. While IsLoading is false, that flag raises the requires-save flag and
 * the OnPropertiesModified event. GetAssociations replaces the lists from the database and clears
 * the flag. UpdateAssociations rewrites the rows only when the flag is set, then clears it. Area
 * builds an item from a ts_areas row, and Tree_UD_Association is the flat record that AuthItems
 * returns.
 */
using Devart.Data.MySql;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace telvetix
{
    public class AreaTreeObject : TS_TreeNode<AreaTreeObject>, telvetix.IAreaTreeObject
    {
        /// <summary>
        /// While true, writes to _RequiresSave are dropped and no event is raised; the constructor
        /// and GetAssociations set it around their bulk work.
        /// </summary>
        public bool IsLoading = false;
        private bool __RequiresSave;
        private bool __IsAssociationsChanged;
        /// <summary>
        /// Outside loading, every write raises OnPropertiesModified, even a write of the value
        /// already held.
        /// </summary>
        bool _RequiresSave
        {
            get { return __RequiresSave; }
            set { if (!IsLoading) { __RequiresSave = value; OnPropertiesModified?.Invoke(); } }
        }
        bool _IsAssociationsChanged
        {
            get { return __IsAssociationsChanged; }
            // The flag is copied into _RequiresSave only while that is false, so a true
            // RequiresSave stays true when this flag is later reset; e.g. after
            // UpdateAssociations, RequiresSave is still true.
            set { __IsAssociationsChanged = value; if (!_RequiresSave) { _RequiresSave = value; } }
        }

        public event Action OnPropertiesModified;

        /// <summary>
        /// The wrapped item; every identity property below reads through to it, so it must not be
        /// null.
        /// </summary>
        IAreaTreeObject TreeObject
        {
            get;
            set;
        }

        public AreaTreeObjectType object_type
        {
            get
            {
                return TreeObject.object_type;
            }
        }

        public int id
        {
            get
            {
                return TreeObject.id;
            }
        }

        public int parent_id
        {
            get
            {
                return TreeObject.parent_id;
            }
        }

        public string name
        {
            get
            {
                return TreeObject.name;
            }
        }

        public string shortname
        {
            get
            {
                return TreeObject.shortname;
            }
        }

        public bool enabled
        {
            get
            {
                return TreeObject.enabled;
            }
        }

        //  List<Tree_UD_Association>  //

        public List<Tree_UD_Association> AuthItems
        {
            get
            {
                // Builds a new list on each read, in the order users, departments, excluded users,
                // excluded departments, each tagged with this node's name; changing the returned
                // list does not touch the four source lists.
                List<Tree_UD_Association> auth_items = new List<Tree_UD_Association>();

                foreach (int user_id in AuthUsers)
                {
                    auth_items.Add(new Tree_UD_Association(user_id, UserDeptType.User, AssociationType.User, name));
                }

                foreach (int department_id in AuthDepartments)
                {
                    auth_items.Add(new Tree_UD_Association(department_id, UserDeptType.Dept, AssociationType.Department, name));
                }

                foreach (int excl_user_id in ExclUsers)
                {
                    auth_items.Add(new Tree_UD_Association(excl_user_id, UserDeptType.User, AssociationType.ExclUser, name));
                }

                foreach (int excl_department_id in ExclDepartments)
                {
                    auth_items.Add(new Tree_UD_Association(excl_department_id, UserDeptType.Dept, AssociationType.ExclDepartment, name));
                }

                return auth_items;
            }
        }


        //  Associations  //

        public EventList<int> AuthUsers { get; set; }
        public EventList<int> AuthDepartments { get; set; }
        public EventList<int> ExclDepartments { get; set; }
        public EventList<int> ExclUsers { get; set; }

        public bool RequiresSave
        {
            // In the shown code, the constructor's final step is the only thing that sets this
            // back to false.
            get { return _RequiresSave; }
        }

        public bool IsAssociationsChanged
        {
            get { return _IsAssociationsChanged; }
        }

        public AreaTreeObject(IAreaTreeObject treeobj)
        {
            IsLoading = true;
            TreeObject = treeobj;

            AuthUsers = new EventList<int>();
            AuthDepartments = new EventList<int>();
            ExclDepartments = new EventList<int>();
            ExclUsers = new EventList<int>();

            // One handler is shared by all four lists, so any add or remove anywhere marks the
            // associations changed.
            EventListHandler<int> IsAssociationsChanged_event = new EventListHandler<int>((EventListEventArgs<int> args_e) => _IsAssociationsChanged = true);
            AuthUsers.AddEvent += IsAssociationsChanged_event;
            AuthUsers.RemoveEvent += IsAssociationsChanged_event;
            AuthUsers.AddEvent += IsAssociationsChanged_event;
            AuthUsers.RemoveEvent += IsAssociationsChanged_event;
            AuthDepartments.AddEvent += IsAssociationsChanged_event;
            AuthDepartments.RemoveEvent += IsAssociationsChanged_event;
            ExclDepartments.AddEvent += IsAssociationsChanged_event;
            ExclDepartments.RemoveEvent += IsAssociationsChanged_event;
            ExclUsers.AddEvent += IsAssociationsChanged_event;
            ExclUsers.RemoveEvent += IsAssociationsChanged_event;

            IsLoading = false;
            // Written after IsLoading is cleared, so it takes effect and leaves RequiresSave
            // false; the event it raises can have no outside subscriber yet, since the object is
            // still being built.
            _RequiresSave = false;
        }

        //  FUNCTIONS  //

        public bool Find_Parent(AreaTree ATree)
        {
            // Returns false when a parent is already linked, so true means "linked on this call",
            // not "has a parent".
            if (Parent is not null)
            {
                return false;
            }

            // -1 marks a node with no parent, as Area sets for a null tsa_parent_id.
            if (parent_id == -1)
            {
                return false;
            }

            // Only nodes of type Adg are candidate parents; the first node with a matching id
            // wins.
            Parent = ATree.ListAllNodes.FirstOrDefault(n => n.object_type == AreaTreeObjectType.Adg && n.id == parent_id);

            return Parent is not null;
        }


        public void UpdateAssociations()
        {
            // Opens a connection just for this call and disposes it afterwards.
            using (MySqlConnection cn = ToolKit.mysql.NewCN(false))
            {
                UpdateAssociations(cn);
            }
        }

        public void UpdateAssociations(MySqlConnection cn)
        {
            // When the flag is clear nothing is written; otherwise all rows for this id and type
            // are deleted and re-inserted from the four lists, so the table ends up matching the
            // lists.
            if (_IsAssociationsChanged)
            {
                ToolKit.mysql.Execute(cn, "Delete FROM ts_areadev_associations WHERE ada_areadev_id = @id AND ada_areadev_type = @type;", this.id, this.object_type);

                foreach (int user_id in AuthUsers)
                {
                    // The association kind goes into ada_target_type, which GetAssociations
                    // switches on to route each row back to its list.
                    ToolKit.mysql.Execute(cn, "Insert INTO ts_areadev_associations (ada_areadev_id, ada_areadev_type, ada_target_id, ada_target_type) VALUES (@1,@2,@3,@4);", this.id, this.object_type, user_id, AssociationType.User);
                }

                foreach (int dpt_id in AuthDepartments)
                {
                    ToolKit.mysql.Execute(cn, "Insert INTO ts_areadev_associations (ada_areadev_id, ada_areadev_type, ada_target_id, ada_target_type) VALUES (@1,@2,@3,@4);", this.id, this.object_type, dpt_id, AssociationType.Department);
                }

                foreach (int excl_user_id in ExclUsers) 
                {
                    ToolKit.mysql.Execute(cn, "Insert INTO ts_areadev_associations (ada_areadev_id, ada_areadev_type, ada_target_id, ada_target_type) VALUES (@1,@2,@3,@4);", this.id, this.object_type, excl_user_id, AssociationType.ExclUser);
                }

                foreach (int excl_dpt_id in ExclDepartments)
                {
                    ToolKit.mysql.Execute(cn, "Insert INTO ts_areadev_associations (ada_areadev_id, ada_areadev_type, ada_target_id, ada_target_type) VALUES (@1,@2,@3,@4);", this.id, this.object_type, excl_dpt_id, AssociationType.ExclDepartment);
                }
            }

            // Cleared even when nothing was written; RequiresSave is not reset (see the
            // _IsAssociationsChanged setter).
            _IsAssociationsChanged = false;
        }

        /// <summary>  Loads the user/department authorization associations for this node from the database. </summary>

        public void GetAssociations(int layer = 0)
        {
            using (MySqlConnection cn = ToolKit.mysql.NewCN(false))
            {
                GetAssociations(cn, layer);
            }
        }

        /// <summary>  Loads the user/department authorization associations for this node from the database. </summary>

        public void GetAssociations(MySqlConnection cn, int layer = 0)
        {
            // The lists are cleared and filled while IsLoading is true, so RequiresSave is not
            // changed. The association flag is reset at the end of this method.
            bool was_loading = IsLoading;
            // The previous value is kept so that a caller which was already loading is still
            // loading on return.
            IsLoading = true;
            try
            {
                AuthUsers.Clear();
                AuthDepartments.Clear();
                ExclUsers.Clear();
                ExclDepartments.Clear();
                AuthItems.Clear();

                foreach (DataRow ada_DR in ToolKit.mysql.FillDT(cn, "SELECT * FROM ts_areadev_associations WHERE ada_areadev_id = @id AND ada_areadev_type = @type;", this.id, this.object_type).Rows)
                {
                    // A null column becomes -1; a target type of -1 or any unknown value matches
                    // no case, so the row is skipped. A null target id with a known type is added
                    // as -1.
                    int target_type = !ToolKit.common.IsDBNullOrNothing(ada_DR["ada_target_type"]) ? ada_DR.Field<int>("ada_target_type") : -1;
                    int target_id = !ToolKit.common.IsDBNullOrNothing(ada_DR["ada_target_id"]) ? ada_DR.Field<int>("ada_target_id") : -1;
                    switch (target_type)
                    {
                        case (int)AssociationType.User: AuthUsers.Add(target_id); break;
                        case (int)AssociationType.Department: AuthDepartments.Add(target_id); break;
                        case (int)AssociationType.ExclUser: ExclUsers.Add(target_id); break;
                        case (int)AssociationType.ExclDepartment: ExclDepartments.Add(target_id); break;
                    }
                }

                // Reset inside the try so the Add calls above do not leave the lists marked
                // changed; if the query throws, this is skipped and the flag stays true.
                _IsAssociationsChanged = false;
            }
            finally
            {
                IsLoading = was_loading;
            }
        }
    }

    /// <summary>
    /// An area as a ts_areas row shows it; no parent is -1.
    /// </summary>
    public class Area : IAreaTreeObject
    {
        public Area(DataRow dr)
        {
            // Field<int> throws on a null tsa_id, while a null tsa_parent_id becomes -1, which
            // Find_Parent treats as having no parent.
            id = dr.Field<int>("tsa_id");
            name = dr["tsa_name"].ToString();
            parent_id = dr.Field<int?>("tsa_parent_id") ?? -1;
        }

        public AreaTreeObjectType object_type => AreaTreeObjectType.area;
        public int id { get; }
        public int parent_id { get; }
        public string name { get; }
        /// <summary>
        /// An area has no separate short name, so the name is reused; areas always report enabled.
        /// </summary>
        public string shortname => name;
        public bool enabled => true;
    }

    /// <summary>
    /// One flattened association: the user or department id, its kind of target, the association
    /// type, and the owning node's name in ad_name.
    /// </summary>
    public class Tree_UD_Association
    {
        public int ud_id;
        public UserDeptType ud_type;
        public string ad_name;
        public AssociationType assoc;

        public Tree_UD_Association(int ud_id, UserDeptType ud_type, AssociationType assoc, string ad_name = "")
        {
            this.ud_id = ud_id;
            this.ad_name = ad_name;
            this.ud_type = ud_type;
            this.assoc = assoc;
        }
    }
}
