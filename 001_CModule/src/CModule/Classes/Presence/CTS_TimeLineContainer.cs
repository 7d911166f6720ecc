/*
 * Holds one timeline per weekday in an array indexed by DayOfWeek, with Sunday at 0 through
 * Saturday at 6. Enumeration skips empty days.
 */
using Newtonsoft.Json;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using ToolKit;

namespace CModule.Classes.Presence
{
	public class CTS_TimeLineContainer : IEnumerable<CTS_TimeLine>
	{
		private CTS_TimeLine[] TimeLines;

		[JsonConstructor]
		public CTS_TimeLineContainer()
		{
			TimeLines = new CTS_TimeLine[7];
		}

		public CTS_TimeLineContainer(CTS_TimeLine[] Days)
		{
			// The given array is used as is, so one shorter than seven throws on the indexer for
			// the later days.
			TimeLines = Days;

		}

		public CTS_TimeLine this[DayOfWeek day]
		{
			get
			{
				return TimeLines[(int)day];
			}
			set
			{
				TimeLines[(int)day] = value;
			}
		}

		public IEnumerator<CTS_TimeLine> GetEnumerator()
		{
			return TimeLines.Where(x => x != null).GetEnumerator();
		}
		IEnumerator IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}
	}
}
