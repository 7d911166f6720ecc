/*
 * Loads one schedule row from Ts_Schedules into a calendar entry: its owner, a period, a priority,
 * a time table id and alternate-week settings parsed from a three-digit Set1 string. The display
 * colour is looked up lazily, from the attached time table or from one built from IdTime, and
 * cached once found. Order reports the owner's id for users and the stored value otherwise.
 */
using CModule.Interfaces;
using Devart.Data.MySql;
using Microsoft.VisualBasic;
using Newtonsoft.Json;
using System;
using System.Drawing;
using System.Linq;
using ToolKit;

namespace CModule.Classes.Presence
{
	public class CTS_Calendar
	{
		public class Set1Structure
		{
			public bool Enabled;
			public int WeekYes;
			public int WeekNo;
			public string Value
			{
				get
				{
					return set1calc();
				}
			}

			public Set1Structure()
			{
				Enabled = false;
				WeekYes = 1;
				WeekNo = 1;
			}

			public Set1Structure(string Str)
			{
				Assign(Str);
			}

			private string set1calc()
			{
				string str;
				if (Enabled)
				{
					str = "2";
				}
				else
				{
					str = "1";
				}

				// For example, Enabled with WeekYes 2 and WeekNo 1 gives "221". Counts above 9
				// give a longer string, which Assign rejects.
				return str+WeekYes.ToString() + WeekNo.ToString();
			}

			public void Assign(string Set1Data)
			{
				if (Set1Data.Length != 3)
				{
					throw new Exception("Data non e formattata bene o is Nothing, Set1Data: " + Set1Data);
				}

				if (!Information.IsNumeric(Set1Data))
				{
					throw new Exception("Set1 Contiene Caratteri: " + Set1Data);
				}

				var arraychar = Set1Data.ToCharArray();
				// Any first digit other than 2 reads as disabled, so both "1" and "0" clear
				// Enabled.
				Enabled = arraychar[0].ToString() == "2";
				WeekYes = arraychar[1].ToString().ToInt();
				WeekNo = arraychar[2].ToString().ToInt();
			}
		}

		private int _Order;
		public int IdSched { get; set; }

		public IUserDept UserDept { get; set; }

		public int Order
		{
			get
			{
				// For a user owner the owner's id wins, and any value set through the setter is
				// ignored.
				if (UserDept.type == telvetix.UserDeptType.User)
				{
					return UserDept.id;
				}

				return _Order;
			}

			set
			{
				_Order = value;
			}
		}

		public int IdTime { get; set; }
	 
		public DateTime StartDate { get; set; }

		public DateTime EndDate { get; set; }

		public int Priority { get; set; }
		private Color? _Color;
		[JsonIgnore]

		public Color? Color
		{
			get
			{
				// A null result is not cached, so with no time table and an IdTime of zero or less
				// every read tries again.
				if (!_Color.HasValue)
				{
					if (TimeTable != null)
					{
						_Color = TimeTable.GetColor();
					}
					else if (IdTime > 0)
					{
						_Color = new CTS_TimeTable(IdTime).GetColor();
					}
				}

				return _Color;
			}
		}

		public Set1Structure AlternateWeeks { get; set; }
		public string set2 { get; set; }

		public CTS_TimeTable TimeTable { get; set; }
		public CTS_TimeLineContainer TimeLines { get; set; }

		public static bool CheckPlanExists(int id)
		{
			// True when the lookup returns any value for the plan id.
			return mysql.Scalar("Select * from Ts_Schedules Where Idplan = @Idplan LIMIT 1", new object[] { id }) != null;
		}

		/// <summary>
		/// Loads the ts_schedules row; its owner is a minimal user or department holding only its id.
		/// </summary>
		public CTS_Calendar(string IdSched, MySqlConnection Conn)
		{
			System.Data.DataRow dr = mysql.FillDR("Select * from Ts_Schedules Where Idplan = @Idplan", Conn, IdSched.ToInt());
			this.IdSched = dr["IdPlan"].ToInt();
			int owner = dr["IdDeptUser"].ToInt();
			if ((telvetix.UserDeptType)dr["TypeDeptUser"].ToInt() == telvetix.UserDeptType.User)
				UserDept = new telvetix.CTS_User { idUser_db = owner, idUser = owner, IsMinimal = true };
			else
				UserDept = new CTS_Department { IdDept = owner, IsMinimal = true };
			Order = 0;
			IdTime = dr["IdTime"].ToInt();
			StartDate = Convert.ToDateTime(dr["StartDate"]);
			EndDate = Convert.ToDateTime(dr["EndDate"]);
			Priority = dr["Priority"].ToInt();
			AlternateWeeks = new Set1Structure(dr["Set1"].ToString());
			set2 = "";
		}
	}
}
