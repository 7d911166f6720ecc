/*
 * Holds one span of time, either service or break, as a start, a duration and a stored end that
 * the StartTime and Duration setters keep equal to start plus duration. The StartTime, Duration,
 * MaxDuration and MinimumService setters each raise this type's own PropertyChanged, which
 * CTS_TimeSegment_Day relays; PauseMode is a plain field and raises nothing. A break in flexible
 * mode reports an end of zero.
 */
using Newtonsoft.Json;
using System;
using System.ComponentModel;

namespace CModule.Classes.Presence
{
    public class CTS_TimeSegment_TimeChunk : CTS_TimeChunk, INotifyPropertyChanged
    {
        private EPeriodType _PeriodType;
        public EPauseMode PauseMode;
        private TimeSpan _Duration;
        private TimeSpan _MaxDuration;
        private TimeSpan _MinimumService;

        /// <summary>
        /// Same dispatch as the day's Invoker: marshalled handlers are queued with BeginInvoke and
        /// the rest run inline.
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
        /// Hides the base class event. Handlers added through a CTS_TimeChunk-typed reference
        /// attach to the base event instead and hear none of the notifications raised here.
        /// </summary>
        public new event PropertyChangedEventHandler PropertyChanged;

        public EPeriodType PeriodType => _PeriodType;

        public override TimeSpan StartTime
        {
            get { return base.StartTime; }
            set
            {
                base.StartTime = value;
                // Keeps the end in step, e.g. a start of 08:00 with a 30 min duration gives an end
                // of 08:30.
                _EndTime = StartTime + _Duration;
                Invoker(PropertyChanged, new PropertyChangedEventArgs("StartTime"));
            }
        }

        public override TimeSpan EndTime
        {
            get
            {
                // A flexible break reports zero whatever its start and duration; every other chunk
                // returns the stored end.
                if (PeriodType == EPeriodType.Break && PauseMode == EPauseMode.flexible)
                    return TimeSpan.Zero;
                else
                    return _EndTime;
            }
        }

        public TimeSpan Duration
        {
            get => _Duration;
            // Recomputes the stored end from the current start, so start and duration may be set
            // in either order.
            set
            {
                _Duration = value;
                _EndTime = StartTime + _Duration;
                Invoker(PropertyChanged, new PropertyChangedEventArgs("Duration"));
            }
        }

        public TimeSpan MaxDuration
        {
            get {
                return _MaxDuration;
            }
            set
            {
                _MaxDuration = value;
                Invoker(PropertyChanged, new PropertyChangedEventArgs("MaxDuration"));
            }
        }

        public TimeSpan MinimumService
        {
            get
            {
                return _MinimumService;
            }
            set
            {
                _MinimumService = value;
                Invoker(PropertyChanged, new PropertyChangedEventArgs("MinimumService"));
            }
        }

        [JsonConstructor]
        public CTS_TimeSegment_TimeChunk()
        {
            // Gives a service chunk with zero start and duration, a 16 h MaxDuration and a zero
            // MinimumService.
            Create(new TimeSpan(), new TimeSpan(), new TimeSpan(16, 0, 0), new TimeSpan(), EPeriodType.Service);
        }


        public CTS_TimeSegment_TimeChunk(TimeSpan Start, TimeSpan Lenght, EPeriodType Type)
        {
            Create(Start, Lenght, new TimeSpan(16, 0, 0), new TimeSpan(), Type);
        }

        /// <summary>
        /// With a single argument, C# picks this overload over the one with an optional pause mode,
        /// so the chunk gets the fixed mode from Create's default.
        /// </summary>
        public CTS_TimeSegment_TimeChunk(EPeriodType Type)
        {
            Create(new TimeSpan(), new TimeSpan(), new TimeSpan(16, 0, 0), new TimeSpan(), Type);
        }

        public CTS_TimeSegment_TimeChunk(EPeriodType Type, EPauseMode PMode = EPauseMode.@fixed)
        {
            Create(new TimeSpan(), new TimeSpan(), new TimeSpan(16, 0, 0), new TimeSpan(), Type, PMode);
        }

        /// <summary>
        /// Assigns through the setters, so each step recomputes the end and raises an event.
        /// PeriodType and PauseMode are set last, so while those setters run the chunk still
        /// reports its earlier type and mode.
        /// </summary>
        public void Create(TimeSpan StartTime_, TimeSpan Duration_, TimeSpan MaxDuration_, TimeSpan MinimumService_, EPeriodType PeriodType_ = EPeriodType.Service, EPauseMode PauseMode_ = EPauseMode.@fixed)
        {
            StartTime = StartTime_;
            Duration = Duration_;
            MaxDuration = MaxDuration_;
            MinimumService = MinimumService_;
            _PeriodType = PeriodType_;
            PauseMode = PauseMode_;
        }
    }
}
