/*
 * Builds the SQL text that reads time records between the @StartDate and @EndDate parameters,
 * which the caller must bind. The extra-information flags add columns and matching joins for the
 * history count, the note and the geolocation. The selection limits the records to one user, or to
 * a department and every department below it. The direction flags then narrow the result by
 * LogAction.
 */
using System; 
using System.Collections.Generic;
using System.Linq;
using System.Text;
using CModule.Interfaces;
using telvetix;
using ToolKit;

namespace CModule.Classes.Database
{
    /// <summary>
    /// Serie di Query GENERICHE utili all'interno di tutto il CloudTS
    /// </summary>
    public static class QueryBuilder
    {
        /// <summary>
        /// Crea la stringa di query per ottenere i record
        /// </summary>
        public static string Helper_GetRecordsQuery(IUserDept ISel, RecordDirections Selection, RecordExtraInformation ExtraData)
        {
            StringBuilder Query = new StringBuilder();
            // These base columns are always selected; the optional ones are added after them and
            // before FROM.
            Query.Append("SELECT r.idLog, r.IdUser, r.valid, r.LogTime, r.LogAction, r.LogMode, r.deviceNum, r.LogCode");

            // The history count depends on the left join to ts_records_history and on the GROUP BY
            // r.idLog further down, and all three test the same flag. Without the grouping, Count
            // would fold the whole result into one row.
            if (ExtraData.HasFlag(RecordExtraInformation.GetHistory))
                Query.Append(", Count(h.id) as history");

            if (ExtraData.HasFlag(RecordExtraInformation.GetExtra))
                Query.Append(", re.id as ExtraID, re.LogNote, re.ShowNote");

            if (ExtraData.HasFlag(RecordExtraInformation.GetGeo))
                Query.Append(", g.id as GeoID, g.latitude, g.longitude, g.accuracy");
            
            Query.Append(" FROM ts_records r");
            // The department filter tests d.idDept, so both joins are needed to get from a record
            // to its user's department.
            if (ISel.type == UserDeptType.Department) // Dipartimento
                Query.Append(" INNER JOIN ts_users u ON r.idUser = u.idUser INNER JOIN ts_depts d ON u.IdDept = d.idDept");

            if (ExtraData.HasFlag(RecordExtraInformation.GetHistory))
                Query.Append(" LEFT OUTER JOIN ts_records_history h On r.idlog = h.idlog");
    
            if (ExtraData.HasFlag(RecordExtraInformation.GetExtra))
                Query.Append(" LEFT OUTER JOIN ts_records_extra re On r.idlog = re.idlog");

            if(ExtraData.HasFlag(RecordExtraInformation.GetGeo))
                Query.Append(" LEFT OUTER JOIN ts_records_geoloc g ON r.idLog = g.idLog");
            
            // Aggiungo il periodo selezionato
            Query.Append(" WHERE r.LogTime >= @StartDate AND r.LogTime <= @EndDate");
            // Invalid records are dropped unless GetInvalid is set.
            if (!ExtraData.HasFlag(RecordExtraInformation.GetInvalid))
                Query.Append(" AND r.valid = 1 ");
            // Query di verifica degli Utenti e Dipartimenti


            string UserDeptWhere = "";
            // The count marks the first department: it opens " AND (" and each later one adds " OR
            // ". For department 4 with sub-department 7 the result is " AND (d.idDept = 4 OR
            // d.idDept = 7)".
            int count = 0;

            if (ISel.type == UserDeptType.Department)
            {
                // Any department node class (C# CTS_Department, VB TS_Department) is walked through
                // its untyped tree links; a department id is its IUserDept id.
                foreach (IUserDept DtNode in NodesDown((ITreeNode)ISel))
                {
                    count++;
                    if (count > 1)
                        UserDeptWhere += " OR ";
                    else
                        UserDeptWhere += " AND (";

                    UserDeptWhere += string.Format("d.idDept = {0}", DtNode.id);
                }

                // The group is closed only if it was opened. NodesDown always yields the starting
                // node, so here it is always opened.
                if (count > 0)
                    UserDeptWhere += ")";
            }

            // ts_records.idUser holds the user number, not the database id that IUserDept.num gives
            // for a CTS_User.
            else if (ISel.type == UserDeptType.User)
                UserDeptWhere = string.Format(" AND r.iduser = {0}", ISel is CTS_User user ? user.idUser : ISel.num);

            else
                throw new Exception("IUserDept does not have type set");

            // The user or department clause and the direction clause are both ANDed to the date
            // range.
            Query.Append(UserDeptWhere);
            // Query di verifica delle Direzioni
            GetWhereFromRecordDirections(Selection, ref Query);

            if (ExtraData.HasFlag(RecordExtraInformation.GetHistory))
                Query.Append(" GROUP BY r.idLog");

            Query.Append(" ORDER BY LogTime");

            return Query.ToString();
        }

        /// <summary>
        /// The node, then each node below it, depth first.
        /// </summary>
        private static IEnumerable<ITreeNode> NodesDown(ITreeNode node)
        {
            // The starting node comes first, so the selected department is part of its own filter.
            // Its _SubNodes are then walked depth first by recursion.
            yield return node;
            foreach (ITreeNode sub in node._SubNodes)
                foreach (ITreeNode below in NodesDown(sub))
                    yield return below;
        }

        /// <summary>
        /// Crea e popola il motore di WHERE query,
        /// </summary>
        private static void GetWhereFromRecordDirections(RecordDirections Selection, ref StringBuilder qBuilder)
        {
            // Directions are collected in the order Entrance, Exit, OpenDoor, which fixes their
            // order in the OR group below.
            var Selections = new List<int>();

            if (Selection.HasFlag(RecordDirections.GetEntrance))
                Selections.Add(ts_directions.Entrance.ToInt());

            if (Selection.HasFlag(RecordDirections.GetExits))
                Selections.Add(ts_directions.Exit.ToInt());

            if (Selection.HasFlag(RecordDirections.GetOpenDoor))
                Selections.Add(ts_directions.OpenDoor.ToInt());

            // With zero or three directions selected no condition is added, so no direction filter
            // applies.
            switch (Selections.Count)
            {
                case 1:
                        qBuilder.Append(string.Format(" AND r.LogAction = {0}", Selections[0]));
                        break;
                        
                case 2:
                    // Two directions without OpenDoor are Entrance and Exit, and that pair is
                    // written as an exclusion of OpenDoor.
                    if (!Selections.Contains(ts_directions.OpenDoor.ToInt()) )
                            qBuilder.Append(string.Format(" AND r.LogAction <> {0}",
                                                          ts_directions.OpenDoor.ToInt()));
                    else
                    {
                        // OpenDoor together with one other direction becomes a parenthesised OR of
                        // equalities, one per selected value, in list order.
                        bool FirstIn = true;
                        qBuilder.Append(" AND (");
                        foreach (int GItem in Selections)
                        {
                            if (!FirstIn)
                                qBuilder.Append(" OR ");
                            qBuilder.Append(string.Format(" r.LogAction = {0}", GItem));
                            FirstIn = false;
                        }
                        qBuilder.Append(")");
                    }
                    break;
            }
        }
    }
}
