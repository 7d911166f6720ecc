using System.Data;
using Devart.Data.MySql;
using ToolKit;

namespace telvetix
{
    /// <summary>
    /// One biometric template of a user, a ts_users_bio row keyed by the user number, the kind and
    /// the index (finger, face). The devices pass the fields to their SDKs by ref and out.
    /// </summary>
    public class bioInfo
    {
        public int idUser;
        public bioType bioType;
        public int bioIndex;
        public int nData1;
        public string sData1;
        public int nData2;
        public string sData2;

        public bioInfo()
        {
        }

        public bioInfo(DataRow dr)
        {
            idUser = dr["idUser"].ToInt();
            bioType = (bioType)dr["bioType"].ToInt();
            bioIndex = dr["bioIndex"].ToInt();
            nData1 = dr["nData1"].ToInt();
            sData1 = dr["sData1"] as string;
            nData2 = dr["nData2"].ToInt();
            sData2 = dr["sData2"] as string;
        }

        /// <summary>
        /// Writes the template, replacing the one of the same user, kind and index.
        /// </summary>
        public void Save(MySqlConnection cn)
        {
            mysql.Execute("REPLACE INTO ts_users_bio (idUser, bioType, bioIndex, nData1, sData1, nData2, sData2) VALUES (@idUser, @bioType, @bioIndex, @nData1, @sData1, @nData2, @sData2)",
                cn, idUser, bioType, bioIndex, nData1, sData1, nData2, sData2);
        }
    }
}
