using System;
using System.Collections.Generic;
using System.Linq;
using ToolKit;
using CModule.Classes.Presence;
using CModule.Classes.Moduli;
using Newtonsoft.Json;
using System.ComponentModel;

namespace CModule.Classes.Presence
{

   

    /// <summary>
    /// Questa classe costituisce il segmento di turno.
    /// </summary>
    public class CTS_TimeSegment : INotifyPropertyChanged
    {

        #region Private
        private ETimeFlexibility _Flexibility;
        private bool _AutoBreakSegmentExists;
        private string _ErrorMessage; //   conserva  i messaggi di errore , cosi che possano essere stampati altrove           
        private ESegmentType _Type;
        private EPauseMode _Pause_Mode;
        private EPauseMinServiceMode _Pause_MinServiceMode;
        private EAutoBreakRemoveFrom _Pause_AutoBreakRemoveFrom;
        private ETimePrecision _Precision;
        private string _SegmentName;

        /// <summary>
        ///    Id  associato a questo segmento.   in TSINTIMES rappresenterzà il segment_id e nella votla TSINCICLES  cycle_id
        /// </summary>
        /// <remarks></remarks>
        public int id;
        private bool _Pause_PunchRequired = true;

        private int _WeekMinutes;
        private CTS_TimeSegment_Day[] _days = new CTS_TimeSegment_Day[7];

        /// <summary>
        /// indica l'area di flip in minuti.  l'area ci flip serve ad interpretare il timbro
        /// </summary>
        /// <remarks></remarks>
        public int _fliprange;
        public CTS_Allineamento allineamento_in;
        public CTS_Allineamento allineamento_out;

        private bool _Valid;

        /// <summary>
        /// Raises an event one subscriber at a time. A subscriber whose target is an
        /// ISynchronizeInvoke that needs marshalling, such as a control reached from a worker
        /// thread, is queued on its own thread. Every other subscriber runs now, on the calling
        /// thread. A null event does nothing, and the sender defaults to this segment.
        /// </summary>
        private void Invoker(MulticastDelegate Event, EventArgs e, object sender = null)
        {
            if (Event == null)
                return;

            if (sender == null)
                sender = this;

            foreach (var item in Event.GetInvocationList())
            {
                if (!(item.Target is System.ComponentModel.ISynchronizeInvoke target) || !target.InvokeRequired)
                {
                    item.DynamicInvoke(sender, e);
                }
                else
                {
                    // BeginInvoke does not wait, so this handler may run after the setter has
                    // returned and later property values have already been written.
                    target.BeginInvoke(item, new object[] { sender, e });
                }

            }
        }
        #endregion
        #region Public 
        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Subscribed to this segment's own PropertyChanged in New. OnChildPropertyChanged
        /// re-raises day and alignment events on that same event, so a child change named
        /// Flexibility also lands here.
        /// </summary>
        public void OnMePropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // ErrorMessage is written by Validate below; dropping it here keeps the handler from
            // reacting to its own output.
            if (e.PropertyName == "ErrorMessage" || e.PropertyName == "AutoBreakSegmentExists")
                return;

            if (e.PropertyName == nameof(Flexibility))
            {
                // se la flessibilita del segmento viene modificata
                // notifica i giorni per cui ogni giorno assume la flessibilita del segmento

                foreach (var day in Days)
                {
                    day.Flexibility = Flexibility;
                    // Uses the Type getter, so days receive the effective type: with flexibility
                    // full_daily or full_weekly, a TimeWithPause segment hands its days Time.
                    day.Type = Type;
                }

                // Runs after every day has been updated, so the emptiness check sees the new day
                // settings.
                Validate();
            }
        }

        public void OnChildPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            Invoker(PropertyChanged, e, sender);
        }


        /// <summary>
        /// rende flessibile in tempo di servizio durante il segmento.   
        /// se  true  ogni giorno del segmento puo avere dislocazione ridotta o estesa nel tempo secondo le richieste del sistema
        ///  secondo:   
        /// - calendario e le RTI attive  ( se pauseflessibile)
        /// </summary>
        public ETimeFlexibility Flexibility { get => _Flexibility; 
            set {
                _Flexibility = value;
            Invoker(PropertyChanged,new PropertyChangedEventArgs("Flexibility"));
            } }
        /// <summary>
        /// indica se c'e' un eventuale segmento di  allontanamento automatico  , quindi una pausa automatica interna al segmento di lavoro
        /// </summary>
        public bool AutoBreakSegmentExists
        {
            get { return _AutoBreakSegmentExists; }
            set
            {
                _AutoBreakSegmentExists = value;
                Invoker(PropertyChanged, new PropertyChangedEventArgs("AutoBreakSegmentExists"));
            }
        }
        public string ErrorMessage
        {
            get { return _ErrorMessage; }
            set
            {
                // prev is true when the message is unchanged. The event fires only on a real
                // change, so repeated Validate calls with the same result stay quiet.
                bool prev = value == this._ErrorMessage;
                this._ErrorMessage = value;
                if(prev == false) Invoker(PropertyChanged, new PropertyChangedEventArgs("ErrorMessage"));
            }
        }
        /// <summary>
        /// imposta la tipologia di segmento: PAUSA,POS,POSPAUSA   
        /// </summary>
        public ESegmentType Type
        {
            // The stored _Type is never altered here; clearing time flexibility makes the segment
            // report TimeWithPause again.
            get
            {
                //se  è flessibile per tempo   il segmento di tipo con pausa viene valutato TimeOnly
                //poi gestiamo l'area e  rispondiamo  nottempo
                if (this.TimeIsFlexible && _Type == ESegmentType.TimeWithPause)
                {

                    return ESegmentType.Time;
                }
                return _Type;
            }
            set
            {
                _Type = value;

               

                // Days get the effective type the getter returns, as a Flexibility change pushes
                // it (see OnMePropertyChanged).
                for (int i = 0; i < Days.Count(); i++)
                {
                    Days[i].Type = Type;
                }
                // Clears any message left by an earlier Validate, since that message was computed
                // for the previous type.
                ErrorMessage = "";
                Invoker(PropertyChanged, new PropertyChangedEventArgs("Type"));
            }
        }

        /// <summary>
        /// indca se la pausa e'  inclusa o meno nell'orario di lavoro
        /// </summary>
        public EPauseMode Pause_Mode
        {
            get { return _Pause_Mode; }
            set
            {
                _Pause_Mode = value;
                for (int i = 0; i < Days.Count(); i++)
                {
                    Days[i].Pause_Mode = _Pause_Mode;
                }
               
                Invoker(PropertyChanged, new PropertyChangedEventArgs("Pause_Mode"));
            }
        }

        /// <summary>
        /// Bind per pratica check su checkbox . se  false equivale a  PauseINClusive
        /// </summary>
        public bool Pause_ModeFlexEnabled
        {
            get { return this.Pause_Mode == EPauseMode.flexible; }
            // Setting this raises Pause_Mode first (through that setter, which also updates every
            // day) and then Pause_ModeFlexEnabled.
            set { this.Pause_Mode = value ? EPauseMode.flexible : EPauseMode.@fixed; Invoker(PropertyChanged, new PropertyChangedEventArgs("Pause_ModeFlexEnabled")); }
        }

        /// <summary>
        /// se  diverso da sola pausa vuol dire che e' richiesto orario di inizio pausa
        /// </summary>
        public bool Pause_MustHaveStartTime
        {
            // Reads the stored _Type, not the effective Type. The condition reduces to: pause
            // segments always, other segments only with a flexible pause.
            get { return _Type == ESegmentType.Pause || (_Type != ESegmentType.Pause && this.Pause_Mode == EPauseMode.flexible); }
        }


        /// <summary>
        /// è memorizzata solo a livello di globalsegment  e ciclo di lavoro .   ma puo cambiare a livello di giorno
        /// stabilisce se ogni pausa debba avere una timbratura di entrata e di uscita
        /// </summary>
        public bool Pause_PunchRequired
        {
            get { return _Pause_PunchRequired; }
            set
            {
                _Pause_PunchRequired = value;
                Invoker(PropertyChanged, new PropertyChangedEventArgs("Pause_PunchRequired"));
            }
        }

        /// <summary>
        /// stabilsce se la mezz'ora di cortesia   ha  valenza   di lavoro effettivo o di pausa
        /// </summary>
        public EPauseMinServiceMode Pause_MinServiceMode
        {
            get { return _Pause_MinServiceMode; }
            set
            {
                _Pause_MinServiceMode = value;
                Invoker(PropertyChanged, new PropertyChangedEventArgs("Pause_MinServiceMode"));
            }
        }

        /// <summary>
        /// stabilsce se la pausa  allontanamento automatico ( AutoBreakSegment)  viene  rimossa   dal servizio diurno .(daily service)  o settimanale(Weekly Service)
        /// </summary>
        public EAutoBreakRemoveFrom Pause_AutoBreakRemoveFrom
        {
            get { return _Pause_AutoBreakRemoveFrom; }
            set
            {
                _Pause_AutoBreakRemoveFrom = value;
                Invoker(PropertyChanged, new PropertyChangedEventArgs("Pause_AutoBreakRemoveFrom"));
            }
        }

        /// <summary>
        /// contiene la precisione del segmento  :   indica se la rappresentazione element_date viene effettuata tramite fill o roundTime
        /// </summary>
        public ETimePrecision Precision
        {
            get { return _Precision; }
            set
            {
                _Precision = value;
                Invoker(PropertyChanged, new PropertyChangedEventArgs("Precision"));
            }
        }

        public string SegmentName
        {
            get { return _SegmentName; }
            set
            {
                // The name is stored trimmed; a null value throws here.
                _SegmentName = value.Trim();
                Invoker(PropertyChanged, new PropertyChangedEventArgs("SegmentName"));
            }
        }

        public int WeekMinutes
        {
            get { return _WeekMinutes; }
            set
            {
                _WeekMinutes = value;
                Invoker(PropertyChanged, new PropertyChangedEventArgs("WeekMinutes"));
            }
        }
        public CTS_TimeSegment_Day[] Days
        {
            get { return this._days; }
            set
            {
                //  se per caso i giorni erano oibject estendiamo pure ad essi la property changed
                foreach (CTS_TimeSegment_Day d in this._days) d.PropertyChanged -= OnChildPropertyChanged; 
                this._days = value;
                foreach (CTS_TimeSegment_Day d in this._days) d.PropertyChanged += OnChildPropertyChanged;
                
            }
        }
        public int FlipRange
        {
            get { return _fliprange; }
            set
            {
                _fliprange = value;
                Invoker(PropertyChanged, new PropertyChangedEventArgs("FlipRange"), this);
            }
        }

        #endregion
        #region Costructor

        public string defaultName_TimeSegment = "Orario di Lavoro";
        public string defaultName_PauseSegment = "Pausa Automatica";
        public string defaultName_TimeWithPauseSegment = "Orario di Lavoro con Pausa";

        #endregion
        #region Costructors
        public CTS_TimeSegment()
        {
            New(type_: CModule.Classes.Presence.ESegmentType.Time);
        }

        public CTS_TimeSegment(ESegmentType segment_type)
        {
            New(type_: segment_type);
        }
        #endregion
        #region Kernel
        /// <summary>
        /// Fields are written directly, not through the setters, so construction raises no
        /// PropertyChanged events.
        /// </summary>
        private void New(ESegmentType type_)
        {

            id = 0;
            _Type = type_;
            _Precision = ETimePrecision.fill_and_flip;
            _Pause_MinServiceMode = EPauseMinServiceMode.servizio;
            _Pause_PunchRequired = true;

            //  normalmente sugli orari di lavoro la pausa e' flessibile
            //  mentre in alcuni casi (Minimo 1,Minimo 2)   la pausa viene forzata a Rigida
            // è anche possibile inserire delle pause rigide all'interno di uno stesso segmento di lavoro
            _Pause_Mode = _Type == CModule.Classes.Presence.ESegmentType.Pause ? EPauseMode.flexible : EPauseMode.@fixed;

            _fliprange = 30;
            // 2400 minutes is 40 hours a week.
            _WeekMinutes = 2400;

            this.allineamento_in = new CTS_Allineamento(15, 2);
            this.allineamento_out = new CTS_Allineamento(2, 15);

            // The array always has seven slots; the index is cast to DayOfWeek, so slot 0 is
            // Sunday and slot 6 is Saturday.
            for (int i = 0; i < Days.Count(); i++)
            {
                Days[i] = new CTS_TimeSegment_Day(_Type, (DayOfWeek)i, this);
                Days[i].PropertyChanged += OnChildPropertyChanged;
            }


            allineamento_in.PropertyChanged += OnChildPropertyChanged;
            allineamento_out.PropertyChanged += OnChildPropertyChanged;

            PropertyChanged += OnMePropertyChanged;

        }

        /// <summary>
        /// isPause and isTime read the effective Type, so a time-flexible TimeWithPause segment
        /// counts as time.
        /// </summary>
        public bool isPause { 
            get
                { 
                    return Type == ESegmentType.Pause;
                }
        }

        public bool isTime{ 
            get
            { 
                return Type ==   ESegmentType.Time  || Type == ESegmentType.TimeWithPause; 
            }
        }


        /// <summary>
        /// rappresenta i minuti di servizio tra tutti i giorni  del segmento
        /// </summary>
        /// <returns></returns>
        /// <remarks></remarks>
        public TimeSpan servizio_durata
        {
            get
            {

                // Sums every day's service minutes. For example, five days of 480 minutes give
                // 2400, which TimeSpan shows as 1.16:00:00 because minutes above 59 roll into
                // hours and days.
                var min = this.Days.Sum(x => x.ServiceChunk.Duration.TotalMinutes).ToInt();
                return new TimeSpan(0, min, 0);
            }
        }
        /// <summary>
        /// rappresenta i minuti di pausa  tra tutti i giorni del segmento
        /// </summary>
        /// <returns></returns>
        /// <remarks></remarks>
        public TimeSpan pausa_durata
        {
            get
            {
                var min = this.Days.Sum(x => x.BreakChunk.Duration.TotalMinutes).ToInt();
                return new TimeSpan(0, min, 0);
            }
        }

        /// <summary>
        /// indica l'esito dell'ultima validazione del segmento di orario
        /// </summary>
        /// <returns></returns>
        public bool Valid { get { return _Valid; } }

        /// <summary>
        /// rappresenta la flessibilita' ti tutto il segmento
        /// </summary>
        public bool TimeIsFlexible {
            get
            {
                return (this.Flexibility == ETimeFlexibility.full_daily || this.Flexibility == ETimeFlexibility.full_weekly);
            }
        }

        /// <summary>
        /// determina se il segmento e' valido
        /// </summary>
        /// <returns>true se valido</returns>
        public bool Validate()
        {
            string msg = "";

            // Reset first so the segment reads as invalid until the emptiness check passes.
            _Valid = false;

            //  valutiamo innanzittutto in aggregato la validita di 
            //  pausa o servizio ,quindi non e' vuoto
            if (isTime)
            {
                // Only the weekly total is tested, so one day with service is enough to pass. Time
                // segments are judged on service minutes, pause segments on pause minutes.
                this._Valid = this.servizio_durata.TotalMinutes > 0;
            }
            else
            {
                this._Valid = this.pausa_durata.TotalMinutes > 0;
            }

            if (! _Valid)
            {
                msg = "Segmento vuoto";
                this.ErrorMessage = msg;
                
                return _Valid;
            }

            // come minimo c'e' uno dei due segmenti di servizio  o  di pausa.
            // specifichiamo quali sono i giorni non validi
            List<DayOfWeek> errors = new List<DayOfWeek>();
            foreach (CTS_TimeSegment_Day s in this.Days)
            {
                if (!s.Valid) errors.Add(s.Day);
            }
            if (errors.Count > 0 && CModule.Classes.Moduli.Comune.APP != null)
            {
                if (errors.Count > 1) msg = string.Format("Ci sono {0} giorni non validi", errors.Count);
                if (errors.Count == 1) msg = "Giorno non valido: " + CModule.Classes.Moduli.Comune.APP.WriteDay(errors[0]);
            }

            _Valid = errors.Count == 0;
            if(_Valid) msg = "";
            ErrorMessage = msg;
            return _Valid;
        }

        #endregion

        /// <summary>
        /// Returns null on any serialization failure, after logging it, so callers must handle
        /// null. Null-valued members are left out of the output.
        /// </summary>
        public string ToJson()
        {
            try
            {
                var jsonsettings = new JsonSerializerSettings()
                {
                    ObjectCreationHandling = ObjectCreationHandling.Auto,
                    NullValueHandling = NullValueHandling.Ignore,
                    MissingMemberHandling = MissingMemberHandling.Ignore
                };
                return ToolKit.common.ToJson(this, jsonsettings);
            }
            catch (Exception em)
            {
                tsglobal.WriteException("Segment.ToJson", em);
                return null;
            }
        }

        /// <summary>
        /// Replaces only an empty name or another type's default, so a name typed by the user
        /// survives a type change. A name never assigned is null and is left as it is. Uses the
        /// effective Type, so a time-flexible TimeWithPause segment gets the plain working-time
        /// default.
        /// </summary>
        public void Set_DefaultSegmentName()
        {
            switch (this.Type)
            {
                case ESegmentType.Time:
                    if (this.SegmentName == "" || this.SegmentName == this.defaultName_PauseSegment || this.SegmentName == this.defaultName_TimeWithPauseSegment)
                    {
                        this.SegmentName = this.defaultName_TimeSegment;
                    }
                    break;

                case ESegmentType.Pause:
                    if (this.SegmentName == "" || this.SegmentName == this.defaultName_TimeSegment || this.SegmentName == this.defaultName_TimeWithPauseSegment)
                    {
                        this.SegmentName = this.defaultName_PauseSegment;
                    }
                    break;

                case ESegmentType.TimeWithPause:
                    if (this.SegmentName == "" || this.SegmentName == this.defaultName_TimeSegment || this.SegmentName == this.defaultName_PauseSegment)
                    {
                        this.SegmentName = this.defaultName_TimeWithPauseSegment;
                    }
                    break;
            }
        }

    }
}
