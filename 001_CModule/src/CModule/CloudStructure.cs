/*
 * Structures that mirror SuperAPI replies: a department with its users and nested sub-departments,
 * a user inside a department, and an access profile. Profile levels and presence states are also
 * defined. Departments and profiles produce MD5 hashes of their content.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using ToolKit;

namespace CModule
{
    public static class CloudStructure
    {
        /// <summary>
        /// SuperAPI reply struct - SMARTSYNC Dept
        /// </summary>
        public struct sa_dept
        {
            public string dn;
            public int did;
            public int pd;
            public Dictionary<int, sa_user_in_dept> du;
            public Dictionary<int, sa_dept> sd;

            /// <summary>
            /// The hash covers the whole JSON of the struct, nested users and sub-departments
            /// included, prefixed with "dt." and the application code. Any change at any depth, or
            /// a different application code, gives a different hash.
            /// </summary>
            public string GetHash()
            {
                var json = ToJson();
                return ToolKit.common.SimpleMD5("dt." + tsglobal.Iapp.cod + json);
            }

            /// <summary>
            /// Equal JSON under the same application code gives equal hash codes.
            /// </summary>
            public override int GetHashCode() { return GetHash().GetHashCode(); }

            public string ToJson() { return ToolKit.common.ToJson(this); }
        }
        
        /// <summary>
        /// SuperAPI reply struct - User in department
        /// </summary>
        public struct sa_user_in_dept
        {
            public string username;
            public int u_num;
            public int d_id;
            public string u_n;
            public string u_s;
        }

        public enum sa_profile_level : int
        {
            system_admin = 6,
            Supervisor = 4,
            Admim = 3,
            user = 2
        }

        public enum sa_profile_state : int
        {
            abset = 0,
            remotePresence = 1,
            physicalPresence = 2,
            remoteService = 3,
            physicalService = 4
        }

        /// <summary>
        /// SuperAPI reply struct - Access profile data
        /// </summary>
        public struct sa_access_profile
        {
            public int linkUser;
            public CloudStructure.sa_profile_level level;
            public int idDept;
            public string Hash()
            {
                // The three values are joined with no separator. linkUser 12, idDept 3 and level
                // Supervisor (4) hash the text "1234".
                return ToolKit.common.SimpleMD5($"{linkUser}{idDept}{level.ToInt()}");
            }
        }
    }
}
