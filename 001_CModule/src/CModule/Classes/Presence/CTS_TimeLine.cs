/*
 * Models one weekday of a time table: start and end-of-service points, automatic breaks and
 * flexibility limits. CalculateTotals walks the points and fills the cached minute totals and
 * service bounds that the read-only Total and OfService properties return, so those values stay
 * stale or zero until it is called after the points change. Clone copies the points, settings and
 * computed totals and detaches the copy from its segment day.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ToolKit;
using Newtonsoft.Json;
using Devart.Data.MySql;

namespace CModule.Classes.Presence
{
	/// <summary>
	/// An automatic break of Duration that CalculateTotals deducts once the day's service reaches
	/// MinimumTime, unless its mode is straordinario.
	/// </summary>
	public class CTS_AutoBreak
	{
		public TimeSpan Duration;
		public TimeSpan MinimumTime;
		public EPauseMinServiceMode Pause_MinServiceMode;
		[JsonIgnore]
		public CTS_TimeSegment Parent; //IDENTIFY WHO HOLDER IS (THE CONTAINER)
		[JsonIgnore]
		public CTS_TimeSegment_Day SegDay;
		public EAutoBreakRemoveFrom RemoveOptionPriority; //REMOVE FROM PLUSE OR MINUS
	}
	public class CTS_FlexabilityProperties
	{
		public CTS_FlexabilityProperties(int _AbsenceValue = 0, int _MaxFlexibility = 0)
		{
			AbsenceValue = _AbsenceValue;
			MaxFlexibility = _MaxFlexibility;

		}
		public int AbsenceValue { get; set; }
		public int MaxFlexibility { get; set; }
	}



	public class CTS_TimeLine
	{

		public DayOfWeek WeekDay;
		public List<CTS_AutoBreak> AutoBreakChunks = new List<CTS_AutoBreak>();
		public bool InNextDay;
		public int WeekFlexibility { get; set; }
		public ETimeFlexibility Flexibility;
		public int _MaxPartialFlexibility;
		public int MaxOverTimeDay;
		public int MaxOverTimeWeek { get; set; }
		public bool WeekFlexibilityRedistributeOrdinaryTime { get; set; }
		public int _TotalBreak = 0;
		public int _TotalService = 0;
		public int _TotalServiceWithoutBreak = 0;
		public int _TotalAutoBreak = 0;
		public int _TotalFlexBreak = 0;
		public TimeSpan _EndOfServiceTime;
		public TimeSpan _StartOfServiceTime;
		public CTS_FlexabilityProperties DayFlexibilityProperties = new CTS_FlexabilityProperties(0, 0);
		[JsonIgnore]
		public CTS_TimeSegment_Day SegmentDay;
		public List<CTS_TimeTableTimePoint> TimePoints = new List<CTS_TimeTableTimePoint>();

		public void CalculateTotals()

		{
			_TotalBreak = 0;
			_TotalService = 0;
			_TotalServiceWithoutBreak = 0;
			_TotalAutoBreak = 0;
			_TotalFlexBreak = 0;
			_EndOfServiceTime = TimeSpan.Zero;
			_StartOfServiceTime = TimeSpan.Zero;
			CTS_TimeTableTimePoint LastEndTime = null;
			CTS_TimeTableTimePoint LastStartTime = null;
			int Count = 0;
			// Only StartService and EndService points matter here, and each is paired with the
			// previous such point in list order, not by time.
			CTS_TimeTableTimePoint Item = Count <= TimePoints.Count - 1 ? TimePoints[Count] : null;
			while (Item != null)
			{
				if (Item.Type == ETimePointType.StartService | Item.Type == ETimePointType.EndService)
				{
					if (LastStartTime != null)
					{
						// Start then End counts as worked time, for example 08:00 to 12:00 adds
						// 240 minutes to both service totals. A flex break on the start point is
						// moved from service to the flex-break total.
						if (LastStartTime.Type == ETimePointType.StartService && Item.Type == ETimePointType.EndService)
						{
							int TotalMinutes = (Item.Time - LastStartTime.Time).TotalMinutes.ToInt();
							_TotalService += TotalMinutes;
							_TotalServiceWithoutBreak += TotalMinutes;
							if (LastStartTime.HasFlexBreak)
							{
								_TotalService -= LastStartTime.FlexBreak.BreakDuration.TotalMinutes.ToInt();
								_TotalFlexBreak += LastStartTime.FlexBreak.BreakDuration.TotalMinutes.ToInt();
							}
						}
						else if (LastStartTime.Type == ETimePointType.EndService && Item.Type == ETimePointType.StartService)
						{
							_TotalBreak += (Item.Time - LastStartTime.Time).TotalMinutes.ToInt();
						}
					}

					LastStartTime = Item;
					Count += 1;
					Item = Count <= TimePoints.Count - 1 ? TimePoints[Count] : null;
					continue;
				}

				Count += 1;
				Item = Count <= TimePoints.Count - 1 ? TimePoints[Count] : null;
			}

			// Start of service is the first StartService point in the list, end of service the last
			// EndService point.
			var startItem = TimePoints.FirstOrDefault(x => x.Type == ETimePointType.StartService);
			var endItem = TimePoints.LastOrDefault(x => x.Type == ETimePointType.EndService);
			// Flexibility is added before the auto breaks are tested, so it can push service over
			// a break's MinimumTime.
			_TotalService += DayFlexibilityProperties.MaxFlexibility;
			_TotalServiceWithoutBreak += DayFlexibilityProperties.MaxFlexibility;
			foreach (CTS_AutoBreak autoBreak in AutoBreakChunks)
			{

				// Breaks are tested in list order against service already reduced by earlier
				// breaks. For example, 480 service minutes and a 30-minute break with a 360-minute
				// minimum leave 450 service minutes and 30 auto-break minutes.
				if (autoBreak.MinimumTime.TotalMinutes <= _TotalService && autoBreak.Pause_MinServiceMode != EPauseMinServiceMode.straordinario)
				{
					_TotalService -= autoBreak.Duration.TotalMinutes.ToInt();
					_TotalAutoBreak += autoBreak.Duration.TotalMinutes.ToInt();
				}
			}

			// TotalBreak becomes gaps plus flex and auto breaks, for example 60 + 0 + 30 = 90.
			_TotalBreak += _TotalFlexBreak + _TotalAutoBreak;
			if (startItem != null)
			{
				_StartOfServiceTime = startItem.Time;
			}

			if (endItem != null)
			{
				_EndOfServiceTime = endItem.Time;
			}
		}



		public int TotalBreak
		{
			get
			{
				return _TotalBreak;
			}
		}

		public int TotalService
		{
			get
			{
				return _TotalService;
			}
		}

		public int TotalServiceWithoutBreak
		{
			get
			{
				return _TotalServiceWithoutBreak;
			}
		}

		public int TotalAutoBreak
		{
			get
			{
				return _TotalAutoBreak;
			}
		}

		public int TotalFlexBreak
		{
			get
			{
				return _TotalFlexBreak;
			}
		}

		public TimeSpan EndOfServiceTime
		{
			get
			{
				return _EndOfServiceTime;
			}
		}

		public TimeSpan StartOfServiceTime
		{
			get
			{
				return _StartOfServiceTime;
			}
		}

		public int MaxPartialFlexibility
		{
			get
			{
				// Only partial flexibility exposes the stored limit. Other modes read 0, although
				// the setter still stores the value.
				if (Flexibility == ETimeFlexibility.partial)
				{
					return _MaxPartialFlexibility;
				}

				return 0;
			}

			set
			{
				_MaxPartialFlexibility = value;
			}
		}

		public int TimeTableID { get; set; } = -1; //Used for NEW way to access timetables


		public CTS_TimeLine(DayOfWeek Day, int _TimeTableID)
		{
			WeekDay = Day;
			TimeTableID = _TimeTableID;
		}

		public CTS_TimeLine Clone()
{
var timelineCopy = new CTS_TimeLine(WeekDay, TimeTableID);
// The copy shares the same AutoBreakChunks list and its entries with this timeline, so edits to
// either show in both.
timelineCopy.AutoBreakChunks = AutoBreakChunks;
timelineCopy.DayFlexibilityProperties.AbsenceValue = DayFlexibilityProperties.AbsenceValue;
timelineCopy.DayFlexibilityProperties.MaxFlexibility = DayFlexibilityProperties.MaxFlexibility;
timelineCopy.WeekFlexibilityRedistributeOrdinaryTime = WeekFlexibilityRedistributeOrdinaryTime;
			//USER TIMETABLES
			foreach (CTS_TimeTableTimePoint item in TimePoints)
			{
				bool add = true;
				// A point is skipped when the copy already has one with the same Time and Type,
				// including paired points added earlier in this loop.
				foreach (CTS_TimeTableTimePoint item_loopVariable in timelineCopy.TimePoints)
				{
					if (item_loopVariable.Time == item.Time && item_loopVariable.Type == item.Type)
					{
						add = false;
						break;
					}
				}

				if (add)
				{
					var timeLinePoint = item.Clone();
					timelineCopy.TimePoints.Add(timeLinePoint);
					// The clone's paired point is added alongside it, so a pair enters the copy
					// together.
					if (timeLinePoint.PairedTimePoint != null)
						timelineCopy.TimePoints.Add(timeLinePoint.PairedTimePoint);
				}
			}

			timelineCopy.InNextDay = InNextDay;
			timelineCopy.Flexibility = Flexibility;
			timelineCopy._MaxPartialFlexibility = _MaxPartialFlexibility;
			timelineCopy.MaxOverTimeDay = MaxOverTimeDay;
			// The totals are carried over, so the copy reads the same figures without calling
			// CalculateTotals.
			timelineCopy._TotalBreak = _TotalBreak;
			timelineCopy._TotalService = _TotalService;
			timelineCopy._TotalServiceWithoutBreak = _TotalServiceWithoutBreak;
			timelineCopy._TotalAutoBreak = _TotalAutoBreak;
			timelineCopy._TotalFlexBreak = _TotalFlexBreak;
			timelineCopy._EndOfServiceTime = _EndOfServiceTime;
			timelineCopy._StartOfServiceTime = _StartOfServiceTime;
			timelineCopy.MaxOverTimeWeek = MaxOverTimeWeek;
			timelineCopy.WeekFlexibility = WeekFlexibility;
			timelineCopy.SegmentDay = null;

return timelineCopy;
        }
    }
}
