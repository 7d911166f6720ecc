/*
 * Models one day's working segment: a service chunk and a break chunk, plus a segment type, a
 * pause mode and a flexibility, and derives from them the segment's end, its length in minutes and
 * its validity. AddEvents re-raises the chunks' property changes on this object's PropertyChanged,
 * so a listener on the day also hears chunk edits, with the chunk as sender. The Pause_Mode and
 * Flexibility setters re-run Validate, whose result is cached and read through Valid; edits to
 * chunk times do not revalidate. The IsInside overloads test inclusive overlap against the service
 * start and the derived end, and always return false for Pause segments.
 */
using Newtonsoft.Json;
using System;
using System.ComponentModel;

namespace CModule.Classes.Presence
{
    public class CTS_TimeSegment_Day : INotifyPropertyChanged
    {
        private ETimeFlexibility _Flexibility;
        /// <summary>
        /// Defaults to Night; only GetApplyFirstDayNight reads or writes it.
        /// </summary>
        private EPreferenceInDay _ApplyFirstDayNight = EPreferenceInDay.Night;
        /// <summary>
        /// Cached result of the last Validate call; false until Validate first runs.
        /// </summary>
        private bool _validated;
        private EPauseMode _pause_Mode;

        /// <summary>
        /// Calls each subscribed handler in turn, with sender defaulting to this. A handler whose
        /// target is an ISynchronizeInvoke that needs marshalling is queued through BeginInvoke and
        /// may run after this returns. Every other handler runs synchronously via DynamicInvoke, so
        /// an exception it throws surfaces here wrapped in a TargetInvocationException.
        /// </summary>
        private void Invoker(MulticastDelegate Event, EventArgs e, object sender = null)
        {
            if (Event == null)
                return;

            if (sender == null)
                sender = this;


            foreach (Delegate d in Event.GetInvocationList())
            {
                ISynchronizeInvoke _sync = d.Target as ISynchronizeInvoke;
                if ((_sync == null) || (!_sync.InvokeRequired))
                    d.DynamicInvoke(new object[] { sender, e });
                else
                    _sync.BeginInvoke(d, new object[] { sender, e });
            }
        }

        /// <summary>
        /// Relays a chunk's notification unchanged and keeps the chunk as sender, so listeners see
        /// the chunk rather than this day.
        /// </summary>
        public void OnChildPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            Invoker(PropertyChanged, e, sender);
        }

        public void OnMePropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            Invoker(PropertyChanged, e, sender);
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public ETimeFlexibility Flexibility
        {
            get => _Flexibility;
            // Validates only when the value actually changes; assigning the same value does
            // nothing further and raises no event.
            set
            {
                bool changed = value != _Flexibility;
                _Flexibility = value;
                if (changed)
                    Validate();
            }
        }

        public DayOfWeek Day { get; set; }

        public ESegmentType Type { get; set; }

        public CTS_TimeSegment_TimeChunk ServiceChunk { get; set; }

        public CTS_TimeSegment_TimeChunk BreakChunk { get; set; }

        [JsonIgnore]
        public string TimeSpanToStringFormat { get; set; } = @"hh\:mm";

        public EPreferenceInDay GetApplyFirstDayNight
        {
            get => _ApplyFirstDayNight;
            // Raises PropertyChanged named ApplyFirstDayNight on every assignment, even when the
            // value is unchanged.
            set
            {
                _ApplyFirstDayNight = value;
                Invoker(PropertyChanged, new PropertyChangedEventArgs("ApplyFirstDayNight"), this);
            }
        }
        [JsonIgnore]
        public CTS_TimeSegment Parent { get; set; }

        public EPauseMode Pause_Mode
        {
            get => _pause_Mode;
            // Copies the mode into BreakChunk, where flexible makes BreakChunk.EndTime report
            // zero, then re-validates. BreakChunk must already exist. No PropertyChanged is
            // raised, because PauseMode on the chunk is a plain field.
            set
            {
                _pause_Mode = value;
                BreakChunk.PauseMode = value;
                Validate();
            }
        }

        /// <summary>
        /// For TimeWithPause the break's duration is added to the service end, e.g. a start of
        /// 08:00 with 8 h of service and a 30 min break ends at 16:30; Pause and any other type
        /// report zero.
        /// </summary>
        public TimeSpan EndTime
        {
            get
            {
                switch (Type)
                {
                    case ESegmentType.Time: return ServiceChunk.EndTime;
                    case ESegmentType.TimeWithPause: return ServiceChunk.EndTime + BreakChunk.Duration;

                    default: return TimeSpan.Zero;
                }
            }
        }

        public bool Valid => _validated;

        /// <summary>
        /// Result is in minutes. Time and TimeWithPause use the service duration, or MaxDuration
        /// under full_weekly flexibility (960 for the 16 h default); Pause uses the break duration,
        /// e.g. a 45 min break gives 45.
        /// </summary>
        public double Lenght
        {
            get
            {
                switch (Type)
                {
                    case ESegmentType.Time:
                    case ESegmentType.TimeWithPause:
                        return Flexibility != ETimeFlexibility.full_weekly ? ServiceChunk.Duration.TotalMinutes : ServiceChunk.MaxDuration.TotalMinutes;
                    case ESegmentType.Pause:
                        return BreakChunk.Duration.TotalMinutes;
                    default:
                        return 0;
                }
            }
        }

        public bool HasLength => Lenght > 0;

        /// <summary>
        /// hh shows only the hours component, so an end at or past a full day is wrapped in
        /// parentheses, e.g. 1.02:30 renders as (02:30).
        /// </summary>
        public string EndTime_ToString => EndTime.TotalDays >= 1 ? $"({EndTime.ToString(TimeSpanToStringFormat)})" : EndTime.ToString(TimeSpanToStringFormat);

        /// <summary>
        /// Builds both chunks and relays their events but does not call New. The 4 h MinimumService
        /// default is therefore not applied, Parent, being JsonIgnore, stays null, and Valid stays
        /// false until a setter such as Pause_Mode runs Validate.
        /// </summary>
        [JsonConstructor]
        public CTS_TimeSegment_Day()
        {
            ServiceChunk = new CTS_TimeSegment_TimeChunk(EPeriodType.Service);
            BreakChunk = new CTS_TimeSegment_TimeChunk(EPeriodType.Break, Pause_Mode);
            AddEvents();
        }

        public CTS_TimeSegment_Day(DayOfWeek dayNumber)
        {
            New(ESegmentType.Time, dayNumber, EPauseMode.@fixed, null);
        }

        public CTS_TimeSegment_Day(ESegmentType type, DayOfWeek daynumber, CTS_TimeSegment Parent)
        {
            // Pause segments get a flexible pause mode, every other type a fixed one.
            New(type, daynumber, type == ESegmentType.Pause ? EPauseMode.flexible : EPauseMode.@fixed, Parent);
        }

        public CTS_TimeSegment_Day(ESegmentType type, DayOfWeek daynumber, EPauseMode pause_mode)
        {
            New(type, daynumber, pause_mode);
        }

        /// <summary>
        /// Order matters here. BreakChunk must exist before Pause_Mode is assigned, because that
        /// setter writes into it and validates. Type is set first so that this validation sees the
        /// right type. The 4 h MinimumService is set only after that first validation, and
        /// AddEvents runs last, so notifications raised while the chunks are built reach no relay.
        /// </summary>
        private void New(ESegmentType type, DayOfWeek daynumber, EPauseMode pause_mode, CTS_TimeSegment Parent = null)
        {
            ServiceChunk = new CTS_TimeSegment_TimeChunk(EPeriodType.Service);
            BreakChunk = new CTS_TimeSegment_TimeChunk(EPeriodType.Break, Pause_Mode);
            Type = type;
            Pause_Mode = pause_mode;
            Day = daynumber;
            BreakChunk.MinimumService = new TimeSpan(4, 0, 0);
            this.Parent = Parent;

            AddEvents();
        }

        /// <summary>
        /// Bounds are inclusive, e.g. a segment from 08:00 to 16:00 contains both 08:00 and 16:00.
        /// </summary>
        public bool IsInside(TimeSpan TimeToCheck)
        {
            if (Type == ESegmentType.Pause)
                return false;

            return TimeToCheck >= ServiceChunk.StartTime && TimeToCheck <= EndTime;
        }

        public bool IsInside(CTS_TimeSegment_Day OtherSegment)
        {
            if ((Type == ESegmentType.Pause) || OtherSegment.Type == ESegmentType.Pause)
                return false;

            // True when either endpoint of the other segment lies within this one, or the other
            // segment encloses this one, bounds inclusive.
            return (OtherSegment.ServiceChunk.StartTime >= ServiceChunk.StartTime && OtherSegment.ServiceChunk.StartTime <= EndTime) ||
                (OtherSegment.EndTime >= ServiceChunk.StartTime && OtherSegment.EndTime <= EndTime) ||
                (OtherSegment.ServiceChunk.StartTime <= ServiceChunk.StartTime && OtherSegment.EndTime >= EndTime);
        }

        /// <summary>
        /// Overlap test against a range, with inclusive bounds. For this segment at 08:00–16:00,
        /// the range 07:00–09:00 matches on its end, 06:00–18:00 matches by enclosing it, and
        /// 16:30–17:00 does not match.
        /// </summary>
        public bool IsInside(TimeSpan TimeToCheckStart, TimeSpan TimeToCheckEnd)
        {
            if (Type == ESegmentType.Pause)
                return false;


            return (TimeToCheckStart >= ServiceChunk.StartTime && TimeToCheckStart <= EndTime) ||
                (TimeToCheckEnd >= ServiceChunk.StartTime && TimeToCheckEnd <= EndTime) ||
                (TimeToCheckStart <= ServiceChunk.StartTime && TimeToCheckEnd >= EndTime);
        }

        /// <summary>
        /// Time and Pause segments are always valid, and unknown types or pause modes are invalid.
        /// A TimeWithPause segment with length and a positive break is checked by pause mode. A
        /// flexible pause needs service strictly longer than MinimumService: with 4 h, 4 h fails
        /// and 4 h 01 passes. A fixed pause needs the break to start strictly after the service
        /// start and before the service end. Otherwise it stays valid.
        /// </summary>
        public bool Validate()
        {
            switch (Type)
            {
                case ESegmentType.Time: _validated = true; break;
                case ESegmentType.TimeWithPause:
                    _validated = true;

                    if (Lenght > 0)
                    {
                        if (BreakChunk.Duration.TotalMinutes > 0)
                        {
                            switch (Pause_Mode)
                            {
                                case EPauseMode.flexible:
                                    _validated = ServiceChunk.Duration > BreakChunk.MinimumService;
                                    break;
                                case EPauseMode.@fixed:
                                    _validated = (ServiceChunk.StartTime < BreakChunk.StartTime) &&
                                        (BreakChunk.StartTime < ((ServiceChunk.StartTime + ServiceChunk.Duration)));
                                    break;
                                default: _validated = false; break;
                            }
                        }
                    }


                    break;
                case ESegmentType.Pause:
                    _validated = true; break;
                default: _validated = false; break;
            }

            return _validated;
        }

        /// <summary>
        /// Each call adds another subscription, so calling it again delivers every relayed
        /// notification twice.
        /// </summary>
        public void AddEvents()
        {
            ServiceChunk.PropertyChanged += OnChildPropertyChanged;
            BreakChunk.PropertyChanged += OnChildPropertyChanged;
        }
    }
}
