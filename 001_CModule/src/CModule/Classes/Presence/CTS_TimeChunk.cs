/*
 * Holds a time span with a start and an end, optionally linked to a segment, and tests whether a
 * time or another span falls inside it. The end is public read-only and is set by the constructors
 * or by subclasses through the protected field.
 */
using System;
using static ToolKit.extensions;

namespace CModule.Classes.Presence
{
    public class CTS_TimeChunk
    {
        public virtual TimeSpan StartTime { get; set; }
        protected TimeSpan _EndTime;
        public virtual TimeSpan EndTime
        {
            get
            {
                return _EndTime;
            }
        }

        /// <summary>
        /// its just for fast access
        /// </summary>
        public CTS_TimeSegment Segment { get; set; }

        public CTS_TimeChunk() { }

        /// <summary>
        /// Segment is copied from the start point's parent only when that is non-null; otherwise it
        /// stays null.
        /// </summary>
        public CTS_TimeChunk(ref CTS_TimeTableTimePoint St, ref CTS_TimeTableTimePoint ET)
        {
            StartTime = St.Time;
            _EndTime = ET.Time;
            if (St.ParentSegment != null)
            {

                Segment = St.ParentSegment;
            }
        }

        public CTS_TimeChunk(ref TimeSpan St, ref TimeSpan ET)
        {
            StartTime = St;
            _EndTime = ET;
        }

        public bool IsInside(TimeSpan TimeToCheck)
        {
            // Both ends are inclusive, so with 08:00–09:00 the time 09:00 counts as inside.
            return (TimeToCheck >= StartTime && TimeToCheck <= EndTime);
        }

        public bool IsInside(CTS_TimeChunk OtherPeriod)
        {
            // A 00:00–00:00 chunk matches nothing. A span that wholly covers this one, such as
            // 07:00–10:00 against 08:00–09:00, also returns false, because neither of its ends
            // lies inside.
            if (StartTime.TotalMinutes == 0 && EndTime.TotalMinutes == 0)
            {
                return false;
            }
            // True when either end of the other span falls inside this one.
            return (OtherPeriod.StartTime >= StartTime && OtherPeriod.StartTime <= EndTime) || (OtherPeriod.EndTime >= StartTime && OtherPeriod.EndTime <= EndTime);
        }

        public bool IsInside(TimeSpan TimeToCheckStart, TimeSpan TimeToChekEnd)
        {
            // A range that starts inside but ends after EndTime returns false.
            return ((TimeToCheckStart >= StartTime && TimeToChekEnd <= EndTime) || (TimeToChekEnd >= StartTime && TimeToChekEnd <= EndTime));
        }

        public int TotalMinutes()
        {
            // Gives a negative value when EndTime is before StartTime.
            return ToolKit.extensions.ToInt((EndTime - StartTime).TotalMinutes);
        }

        public TimeSpan TotalTime()
        {
            return EndTime - StartTime;
        }

    }
}
