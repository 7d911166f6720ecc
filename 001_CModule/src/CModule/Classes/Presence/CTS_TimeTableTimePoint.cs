using System;
using System.Drawing;
using CModule.Classes.Moduli;
using Newtonsoft.Json;
using telvetix;

namespace CModule.Classes.Presence
{
    /// <summary>
    /// Calendar Time Point
    /// </summary>
    public class CTS_TimeTableTimePoint : CTS_TimePoint
    {
        /// <summary>
        /// Parent Segment
        /// </summary>
        [JsonIgnore] // Ignoring the property while serializing to JSON
        public CTS_TimeSegment ParentSegment { get; set; }
        /// <summary>
        /// Clone keeps this link both ways, and a cloned pair points only at each other, never back
        /// at the source points.
        /// </summary>
        public CTS_TimeTableTimePoint PairedTimePoint;
        // Paired TimePoint (same index in other array) in case of automatic breaks

        /// <summary>
        /// Reference a Virtual Record
        /// </summary>
        public TS_Record RefToVirtualRecord { get; set; }

        /// <summary>
        /// Time precision mode
        /// </summary>
        public ETimePrecision Precision { get; set; }

        /// <summary>
        /// Set pause in other branch if none found
        /// </summary>
        public bool PauseNoPunchReqiuerd { get; set; }

        /// <summary>
        /// Aligment for flip_records flag smart:
        /// 0 = no change
        /// </summary>
        public int AligmentPre { get; set; }

        /// <summary>
        /// Aligment for flip_records flag smart:
        /// 1 = can not FILL, so FLIP
        /// 2 =  can not FILL but can FLIP
        /// </summary>
        public int AligmentPost { get; set; }

        public CTS_FlexBreak FlexBreak { get; set; }

        /// <summary>
        /// Returns whether the virtual time was replaced with a real firstcheck
        /// </summary>
        public bool RecordAssigned
        {
            // Clone resets both alignment flags, so a cloned point always starts out unassigned.
            get { return RecordFlipAligned || RecordTimeAligned; }
        }

        /// <summary>
        /// Records already flip aligned by smart flag
        /// </summary>
        public bool RecordFlipAligned { get; set; }

        /// <summary>
        /// Records already time aligned by smart flag
        /// </summary>
        public bool RecordTimeAligned { get; set; }

        /// <summary>
        /// Partial flex service start in minutes
        /// </summary>
        public int PartialFlex { get; set; }

        /// <summary>
        /// Create a partial service start/stop
        /// </summary>
        public CTS_TimeTableTimePoint PartialFlexPoint
        {
            get
            {
                // A zero or negative PartialFlex gives null. Only StartService and EndService
                // produce a point; any other type gives null. StartService at 08:00 with
                // PartialFlex 30 gives PartialFlexStart at 07:30. EndService at 17:00 gives
                // PartialFlexStop at 17:30. Each read builds a new object.
                if (PartialFlex > 0)
                    switch (Type)
                    {
                        case ETimePointType.StartService:
                            return new CTS_TimeTableTimePoint(Time.Add(TimeSpan.FromMinutes(-PartialFlex)),
                                ETimePointType.PartialFlexStart);
                        case ETimePointType.EndService:
                            return new CTS_TimeTableTimePoint(Time.Add(TimeSpan.FromMinutes(PartialFlex)),
                                ETimePointType.PartialFlexStop);
                    }

                return null;
            }
        }

        /// <summary>
        /// Checks if Flex point has a pause
        /// </summary>
        public bool HasFlexBreak
        {
            // A break with zero or negative duration counts as no break.
            get { return FlexBreak != null && FlexBreak.BreakDuration.TotalMinutes > 0; }
        }

        /// <summary>
        /// Max flip range between index-fit flip FROM this end|endservice TO inverse pair start|startservice otherwise doesnt flip.
        /// If 0 difference in time is ignored.
        /// </summary>
        public int FlipRange { get; set; }

        public CTS_TimeTableTimePoint(TimeSpan Time_, ETimePointType Type_)
        {
            this.Time = Time_;
            this.Type = Type_;
        }

        /// <summary>
        /// Create a pseudorecord for a point in the calendar
        /// </summary>
        public TS_Record GenerateVirtualRecord(DateTime Day)
        {
            var rec = new TS_Record(RecordSource.VirtualCalendar);
            // The log time is the day plus the offset, so a Time of 24 hours or more lands on a
            // following day.
            rec.logTime = Day.Add(Time);
            // Only StartService becomes an entrance. Every other type, including EndService and
            // the partial flex points, becomes an exit.
            rec.logAction = Type == ETimePointType.StartService ? ts_directions.Entrance : ts_directions.Exit;

            // Each call replaces the stored reference, so only the latest generated record stays
            // linked.
            RefToVirtualRecord = rec;
            return rec;
        }

        /// <summary>
        /// The copy is shallow. ParentSegment, FlexBreak and RefToVirtualRecord are shared with the
        /// source, and the alignment flags start cleared.
        /// </summary>
        internal CTS_TimeTableTimePoint Clone()
        {
            var nic = new CTS_TimeTableTimePoint(Time, Type);
            nic.ParentSegment = ParentSegment;
            nic.AligmentPost = AligmentPost;
            nic.AligmentPre = AligmentPre;
            // The same FlexBreak instance is shared, so changing its fields through the clone also
            // changes the source.
            nic.FlexBreak = FlexBreak;
            nic.PartialFlex = PartialFlex;
            nic.Precision = Precision;
            nic.RecordFlipAligned = false;
            nic.RecordTimeAligned = false;
            nic.RefToVirtualRecord = RefToVirtualRecord;
            nic.PauseNoPunchReqiuerd = PauseNoPunchReqiuerd;
            nic.FlipRange = FlipRange;
            // This is cleared first so that a point without a partner never keeps a link to the
            // source's partner.
            nic.PairedTimePoint = null;

            if (PairedTimePoint != null)
            {
                // The partner is copied one level deep only. Its own partner link is replaced by
                // the new clone below.
                var nicp = new CTS_TimeTableTimePoint(this.PairedTimePoint.Time, PairedTimePoint.Type);
                nicp.ParentSegment = PairedTimePoint.ParentSegment;
                nicp.AligmentPost = PairedTimePoint.AligmentPost;
                nicp.AligmentPre = PairedTimePoint.AligmentPre;
                nicp.FlexBreak = PairedTimePoint.FlexBreak;
                nicp.PartialFlex = PairedTimePoint.PartialFlex;
                nicp.Precision = PairedTimePoint.Precision;
                nicp.RecordFlipAligned = false;
                nicp.RecordTimeAligned = false;
                nicp.RefToVirtualRecord = PairedTimePoint.RefToVirtualRecord;
                nicp.PauseNoPunchReqiuerd = PairedTimePoint.PauseNoPunchReqiuerd;
                nicp.FlipRange = PairedTimePoint.FlipRange;

                // Both links are set so that the new pair refers to each other in both directions.
                nicp.PairedTimePoint = nic;
                nic.PairedTimePoint = nicp;
            }

            return nic;
        }
    }

    public class CTS_FlexBreak
    {
        public TimeSpan BreakDuration;
        public TimeSpan MinService;
        public bool AllowMultiple;
        public TimeSpan ServiceTotal;
        public CTS_TimeSegment parentSegment;
    }

    public class CTTColor
    {
        public Color Color;
        public int idTT;
    }
}
