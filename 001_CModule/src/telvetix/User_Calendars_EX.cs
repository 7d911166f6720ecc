using CModule.Classes.Presence;

namespace telvetix
{
    public enum UserDeptType
    {
        Dept,
        User,
        Department = Dept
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
        ExclDepartment = 5
    }

}
