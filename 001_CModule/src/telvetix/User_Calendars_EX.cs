using CModule.Classes.Presence;

namespace telvetix
{
    public enum UserDeptType
    {
        Dept,
        User,
        Department = Dept,
        /// <summary>
        /// VB names of the same two states: a department with the departments below it (DeptAll,
        /// Officer) and a user account.
        /// </summary>
        DeptAll = Dept,
        Officer = Dept,
        UserAccount = User
    }

    /// <summary>
    /// Starts at 1, so a default-initialised value of 0 matches no member.
    /// </summary>
    public enum AssociationType
    {
        User = 1, 
        Department = 2,
        workcode = 3,
        ExclUser = 4,
        ExclDepartment = 5,
        /// <summary>
        /// VB names of the same associations as seen by an inheritance node: a department authorised,
        /// a user added, a department or a user excluded.
        /// </summary>
        Authorized = Department,
        UserAdded = User,
        Excluded = ExclDepartment,
        UserExcluded = ExclUser,
        /// <summary>
        /// The node's children inherit the authorisation.
        /// </summary>
        InheritanceChecked = 6
    }

}
