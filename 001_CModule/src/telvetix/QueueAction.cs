/*
 * Keeps the per-device user rows in ts_devices_users in step with the user list. A QueueAction
 * holds a device id, a user number and an action type, and Save routes add and edit actions to
 * Update and delete actions to Remove. GetCTSUserListForQueue loads the enabled users that these
 * actions are applied to. Clear removes rows by user, by device or by both. The overloads that
 * take a connection let callers share one connection, while the parameterless ones open their own.
 */
using Devart.Data.MySql;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using ToolKit;
using CModule;

namespace telvetix
{
    public class QueueAction
    {
        #region Public Properties

        public int idDevice;
        public int nUser;
        public QueueActionType Action;

        #endregion Public Properties
        #region Constructor

        public QueueAction(int _IdDevice, int _IdUser, QueueActionType _Action)
        {
            this.idDevice = _IdDevice;
            this.nUser = _IdUser;
            this.Action = _Action;
        }
        /// <summary>
        /// Users are keyed by idUser, so if two rows carry the same number the later row replaces
        /// the earlier one. When GetBio is true, each user also makes its own GetBio call on the
        /// same connection.
        /// </summary>
        public static Dictionary<int, CTS_User> GetCTSUserListForQueue(MySqlConnection cn, bool GetBio = true)
        {
            DataTable dt;
            var l = new Dictionary<int, CTS_User>();

            dt = ToolKit.mysql.FillDT(cn, "SELECT id, idUser as num, name_first, name_last, username, idDept, Card, Pwd, isAdmin, tzGroup FROM ts_users WHERE Enabled = 1");

            foreach (DataRow dr in dt.Rows)
            {
                CTS_User u = CTS_User.CreateUserForQueue(dr);
                if (GetBio) { u.GetBio(cn, true); }
                l[u.idUser] = u;
            }

            dt.Dispose();
            dt = null;

            return l;
        }
        /// <summary>
        /// Refuses to run when no filter would be added, which would otherwise delete every row in
        /// ts_devices_users.
        /// </summary>
        public static bool Clear(MySqlConnection cn, int nUser = 0, int idDevice = 0)
        {
            // A negative nUser counts as no user filter, but any non-zero idDevice, negative ones
            // included, counts as a device filter.
            if (nUser <= 0 && idDevice == 0) { return false; }

            string sql = "DELETE FROM ts_devices_users";
            // has_where makes sure the second filter is joined with And. For example, nUser 5 and
            // idDevice 3 give "DELETE FROM ts_devices_users WHERE nUser = 5 And idDevice = 3".
            bool has_where = false;
            if (nUser > 0)
            {
                if (!has_where)
                {
                    sql += " WHERE nUser = " + nUser;
                    has_where = true;
                }
                else { sql += " And nUser = " + nUser; }
            }
            if (idDevice != 0)
            {
                if (!has_where)
                {
                    sql += " WHERE idDevice = " + idDevice;
                    has_where = true;
                }
                else { sql += " And idDevice = " + idDevice; }
            }

            return ToolKit.mysql.Execute(sql, cn);
        }
        public static bool Clear(int nUser = 0, int idDevice = 0)
        {
            // The connection is created here and disposed when the delete returns.
            using (MySqlConnection cn = ToolKit.mysql.NewCN(false))
            {
                return Clear(cn, nUser, idDevice);
            }
        }
        /// <summary>
        /// Action types other than add, edit and delete do nothing. The user number comes from
        /// u.idUser and not from the nUser field, so u must not be null for any of the three
        /// handled actions.
        /// </summary>
        public void Save(MySqlConnection cn, CTS_User u)
        {
            switch (this.Action)
            {
                case QueueActionType.EditUser:
                case QueueActionType.AddUser:
                    Update(cn, u, this.idDevice);
                    break;
                case QueueActionType.DeleteUser:
                    Remove(cn, u.idUser, this.idDevice);
                    break;
                default:
                    break;
            }
        }
        public static void Update(MySqlConnection cn, CTS_User u, int idDevice, bool ignore_biometric = false)
        {
            // On insert, the biometric column is written only when the caller has not asked to
            // ignore it and the application setting is on.
            bool checkBiometricInfo = (!ignore_biometric && tsglobal.Iapp.shortcut_PersonalInfo_use);

            // The user's hash strings are stored as compact JSON in userHash_log.
            string log = JsonConvert.SerializeObject(u.UserHashStrings, Formatting.None);
           
            string sql = "SELECT COUNT(*) FROM ts_devices_users WHERE idDevice = @idDev AND nUser = @nUser;";
            // A count of zero means no row exists yet for this device and user pair, so a new row
            // is inserted; otherwise the existing row is updated.
            bool useInsert = ToolKit.mysql.Scalar<int>(cn, sql, idDevice, u.idUser) <= 0;

            List<object> l = new List<object>();

            if (useInsert)
            {
                sql = "INSERT INTO ts_devices_users (idDevice, nUser, userHash";
                // The values in l are added in the same order as their placeholders appear in sql,
                // including the optional biometric value.
                l.AddRange(new object[] { idDevice, u.idUser, u.UserHash });
                if (checkBiometricInfo)
                {
                    sql = sql + ", userBio";
                }
                sql = sql + ", userHash_log, lastUpdatePC) VALUES (@idDev, @nUser, @uHash";

                if (checkBiometricInfo) 
                {
                    sql = sql + ", @uBio";
                    l.Add(u.BioHash);
                }

                sql = sql + ", @uHashLog, @PC);";
                l.AddRange(new object[] { log, Environment.MachineName });
                ToolKit.mysql.Execute(cn, sql, l);
                return;
            }

            l.Add(u.UserHash);
            sql = "UPDATE ts_devices_users SET userHash = @hash";
            // In the update branch only the application setting decides whether userBio is
            // written; ignore_biometric is not checked here.
            if (tsglobal.Iapp.shortcut_PersonalInfo_use)
            {
                sql += ", userBio = @bioHash";
                l.Add(u.BioHash);
            }
            // Only the update branch sets lastUpdateDate, using the database's NOW().
            sql = sql + ", userHash_log = @log, lastUpdatePC = @PC, lastUpdateDate = NOW() WHERE idDevice = @idDev AND nUser = @nUser";
            l.AddRange(new object[] { log, Environment.MachineName, idDevice, u.idUser });
            ToolKit.mysql.Execute(cn, sql, l);

        }

        public static void Remove(MySqlConnection cn, int nUser, int idDevice)
        {
            // Deletes only the single row for this device and user pair.
            ToolKit.mysql.Execute(cn, "DELETE FROM ts_devices_users WHERE idDevice = @idDevice AND nUser = @nUser;", idDevice, nUser);
        }

        #endregion Constructor
    }
}
