/*
 * Models one working timetable: a name, flexibility and overtime settings, plus an ordered list of
 * time segments that is stored as a JSON column of one ts_timetables row. Loading, adding or
 * removing segments subscribes this object to their PropertyChanged. Most segment changes re-run
 * ValidateHours, which rebuilds the seven ValidatedDays entries, sets Valid and writes error
 * messages back onto segments, and the change is then re-raised as this object's own event. Events
 * go through Invoker, which marshals each handler to its owner's thread when needed. While
 * IsReloading is true, Name, ShortName and Hidden stay silent and Flexibility is not copied into
 * segments.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Data;
using ToolKit;
using Devart.Data.MySql;
using Newtonsoft.Json;

namespace CModule.Classes.Presence
{
    public class CTS_TimeTable : INotifyPropertyChanged
    {
        #region EVENTS

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Delivers the event one subscriber at a time. A handler whose target is an
        /// ISynchronizeInvoke that needs a thread switch is posted with BeginInvoke and returns at
        /// once. Every other handler runs synchronously with DynamicInvoke, with this object as
        /// sender.
        /// </summary>
        private void Invoker(MulticastDelegate Event, EventArgs e)
        {
            if (Event == null) return;

            foreach (Delegate del in Event.GetInvocationList())
            {
                ISynchronizeInvoke syncInvoke = del.Target as ISynchronizeInvoke;

                if ((syncInvoke != null) && syncInvoke.InvokeRequired)
                    syncInvoke.BeginInvoke(del, new object[] { this, e });
                else
                    del.DynamicInvoke(new object[] { this, e });
            }
        }

        #endregion

        #region PUBLIC INSTANCE PROPERTIES

        public bool Valid { get { return _valid; } set { _valid = value; } }
        public int id { get; set; }

        public string Name
        {
            get { return _Name; }
            set { _Name = value; InvokePropertyChanged("Name"); }
        }

        public string ShortName
        {
            get { return _ShortName; }
            set { _ShortName = value; InvokePropertyChanged("ShortName"); }
        }

        /// <summary>
        /// Setting this also pushes the same value into every current segment, except while
        /// IsReloading. The event is raised in both cases.
        /// </summary>
        public ETimeFlexibility Flexibility
        {
            get { return _Flexibility; }
            set
            {
                _Flexibility = value;
                if (!IsReloading)
                    foreach (CTS_TimeSegment s in Segments) s.Flexibility = value;
                Invoker(PropertyChanged, new PropertyChangedEventArgs("Flexibility"));
            }
        }

        public bool Hidden
        {
            get { return _Hidden; }
            set { _Hidden = value; if (!IsReloading) Invoker(PropertyChanged, new PropertyChangedEventArgs("Hidden")); }
        }

        /// <summary>
        /// An unsaved timetable (id 0) has no colour. Otherwise the id and the application token
        /// are hashed through common.SimpleMD5, and the UTF-8 bytes of that text seed PickColor
        /// against the shared pool, so the same id and token give the same starting candidates.
        /// </summary>
        public Color? GetColor()
        {
            if (this.id == 0)
                return null;

            byte[] idMD5 = System.Text.Encoding.UTF8.GetBytes(common.SimpleMD5(string.Format("{0}.{1}", id, Moduli.Comune.APP.PCTOKEN)));
            return PickColor(idMD5, this.id, ref Moduli.Comune.used_TTcolors_pool);
        }

        /// <summary>
        /// Tries each window of six consecutive bytes as a colour candidate and keeps the first one
        /// that is not within 30 on every channel of a pool colour owned by another timetable. If
        /// every candidate clashes, the last one is kept. Each call appends its result to the pool,
        /// even for an id already present. With fewer than six bytes the loop never runs, and the
        /// transparent white set on the next line is returned.
        /// </summary>
        private Color PickColor(byte[] bColor, int idTT, ref List<CTTColor> pool)
        {
            if (pool == null)
            {
                pool = Moduli.Comune.used_TTcolors_pool;
            }

            Color c = Color.FromArgb(0, 255, 255, 255);

            for (int i = 0; i <= bColor.Length - 6; i++)
            {
                // The sum of six bytes is at most 1530, so the packed ARGB value only fills blue
                // and the low bits of green. For example, a sum of 300 (0x12C) gives R 0, G 1, B
                // 44.
                c = Color.FromArgb(bColor[i] + bColor[i + 1] + bColor[i + 2] + bColor[i + 3] + bColor[i + 4] + bColor[i + 5]);

                int[] RGB = new int[]
                {
                    c.R,
                    c.G,
                    c.B
                };

                int soglia_pattern = 30;
                int soglia_bianco = 245;
                int soglia_nero = 80;
                //Check sui limiti del nero e del bianco
                CheckBlackLimit(ref RGB, soglia_pattern, soglia_nero);
                CheckWhiteLimit(ref RGB, soglia_pattern, soglia_bianco);
                // Rebuilt opaque from the adjusted channels. The pool comparison below uses these
                // adjusted values, not the raw candidate.
                c = Color.FromArgb(RGB[0], RGB[1], RGB[2]);

                bool found = true;

                foreach (CTTColor TTC in pool)
                {
                    if (idTT != TTC.idTT)
                    {
                        Color first = TTC.Color;

                        if (Math.Abs(first.R - RGB[0]) <= soglia_pattern && Math.Abs(first.G - RGB[1]) <= soglia_pattern && Math.Abs(first.B - RGB[2]) <= soglia_pattern)
                        {
                            //sono uguali
                            found = false; break;
                        }
                    }
                }

                if (found) break;

            }

            CTTColor newTTC = new CTTColor();
            newTTC.Color = c;
            newTTC.idTT = idTT;
            pool.Add(newTTC);

            return c;
        }

        /// <summary>
        /// While all three channels are above the white threshold, lowers R, G and B by
        /// soglia_pattern in turn. It rechecks before each step and stops as soon as any channel is
        /// at or below the threshold. The array is changed in place.
        /// </summary>
        private void CheckWhiteLimit(ref int[] RGB, int soglia_pattern, int soglia_bianco)
        {
            while (true)
            {
                for (int i = 0; i < 3; i++)
                {
                    if (RGB[0] > soglia_bianco && RGB[1] > soglia_bianco && RGB[2] > soglia_bianco)
                    {
                        RGB[i] -= soglia_pattern;
                    }
                    else
                    {
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// Mirror of CheckWhiteLimit. While all three channels are below the black threshold,
        /// raises them one at a time by soglia_pattern and stops at the first check where any
        /// channel has reached it.
        /// </summary>
        private void CheckBlackLimit(ref int[] RGB, int soglia_pattern, int soglia_nero)
        {
            while (true)
            {
                for (int i = 0; i < 3; i++)
                {
                    if (RGB[0] < soglia_nero && RGB[1] < soglia_nero && RGB[2] < soglia_nero)
                    {
                        RGB[i] += soglia_pattern;
                    }
                    else
                    {
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// Indica quali ore delle giornate manchevoli del servizio saranno inserite
        /// </summary>
        public bool Weekly_RearrangeHours
        {
            get { return _Weekly_RearrangeHours; }
            set { _Weekly_RearrangeHours = value; Invoker(PropertyChanged, new PropertyChangedEventArgs("Weekly_RearrangeHours")); }
        }
        /// <summary>
        /// Valore in minuti delle ore complete per incremento flessibilità
        /// </summary>
        public int PartialFlexAmount { get { return _PartialFlexAmount; } set { _PartialFlexAmount = value; Invoker(PropertyChanged, new PropertyChangedEventArgs("PartialFlexAmount")); } }

        public bool IsReloading { get; set; }

        /// <summary>
        /// The constructor sets both overtime limits to -1. A loaded row supplies its own values.
        /// </summary>
        public int MaxOvertime_day   { get { return _MaxOvertime_day; } set { _MaxOvertime_day = value; Invoker(PropertyChanged, new PropertyChangedEventArgs("MaxOvertime_day")); } }
        public int MaxOvertime_week  { get { return _MaxOvertime_week; } set { _MaxOvertime_week = value; Invoker(PropertyChanged, new PropertyChangedEventArgs("MaxOvertime_week")); } }

        /// <summary>
        /// For example, ShortName "AB", Name "Turno" and Hidden true give "AB - Turno
        /// [Archiviato]". An empty or blank ShortName drops the prefix and its dash.
        /// </summary>
        public string DisplayMember { get { return (string.IsNullOrWhiteSpace(ShortName) ? "" : ShortName + " - ") + Name + (Hidden ? " [Archiviato]" : ""); } }
        public string ValueMember { get { return id.ToString(); } }

        /// <summary>
        /// Seven slots, filled by ValidateHours and indexed by the time line's WeekDay as an
        /// integer.
        /// </summary>
        public CTimeTableValidationDay[] ValidatedDays { get { return _ValidatedDays; } }

        public bool autobreakSegmentExists
        {
            get
            {
                return _AutoBreakSegmentExists;
            }
        }

        /// <summary>
        /// True only for the two full flexibility modes. Other values count as not flexible.
        /// </summary>
        public bool TimeIsFlexible => Flexibility == ETimeFlexibility.full_daily || Flexibility == ETimeFlexibility.full_weekly;

        /// <summary>
        /// Each read wraps the live list in a new read-only view. Changes go through the
        /// Add/Remove/Clear methods so that event subscriptions and validation stay in step.
        /// </summary>
        [JsonIgnore]
        public ReadOnlyCollection<CTS_TimeSegment> Segments { get { return new ReadOnlyCollection<CTS_TimeSegment>(_Segments); } }

        #endregion

        #region PRIVATE INSTANCE DATAS

        private bool _Hidden;
        private bool _Weekly_RearrangeHours;
        /// <summary>
        /// This initializer only holds until a constructor runs: the parameterless one sets 60, and
        /// a loaded row sets the stored value.
        /// </summary>
        private int _PartialFlexAmount = 1;
        private int _MaxOvertime_week = 0;
        private int _MaxOvertime_day = 0;
        private ETimeFlexibility _Flexibility;

        private string _ShortName;
        private string _Name;
        [JsonIgnore]
        private List<CTS_TimeSegment> _Segments = new List<CTS_TimeSegment>();
        private bool _AutoBreakSegmentExists;
        /// <summary>
        /// The slots start null. LoadValidationDays must fill them before ValidateHours clears
        /// them.
        /// </summary>
        private CTimeTableValidationDay[] _ValidatedDays = new CTimeTableValidationDay[7];
        private bool _valid = false;

        #endregion

        #region CONSTRUCTOR

        /// <summary>
        /// Crea un nuovo orario fittizio
        /// </summary>
        [Newtonsoft.Json.JsonConstructor]
        public CTS_TimeTable()
        {
            // These go through the property setters, so events fire and Flexibility is pushed to
            // segments, but the segment list is still empty and no one can have subscribed yet.
            id = 0;
            Name = "";
            ShortName = "";
            PartialFlexAmount = 60;
            Weekly_RearrangeHours = false;
            MaxOvertime_day = -1;
            MaxOvertime_week = -1;
            Flexibility = ETimeFlexibility.disabled;

            LoadValidationDays();
        }

        /// <summary>
        /// All fields come from the given row through LoadDBData, so the row needs every column
        /// LoadDBData reads.
        /// </summary>
        public CTS_TimeTable(DataRow dr) { LoadDBData(dr); }

        /// <summary>
        /// Crea un istanza della timetable con l'id dato
        /// </summary>
        /// <param name="idTime"></param>
        public CTS_TimeTable(int idTime)
        {
            // If no row matches, nothing is loaded: id stays 0 and the validation-day slots are
            // not filled.
            DataTable DT = mysql.FillDT("SELECT * FROM ts_timetables WHERE idTime = @ID", idTime);
            if (DT.Rows.Count > 0) LoadDBData(DT.Rows[0]);
        }
        #endregion

        #region PRIVATE INSTANCE METHODS

        private void LoadValidationDays()
        {
            _ValidatedDays[0] = new CTimeTableValidationDay();
            _ValidatedDays[1] = new CTimeTableValidationDay();
            _ValidatedDays[2] = new CTimeTableValidationDay();
            _ValidatedDays[3] = new CTimeTableValidationDay();
            _ValidatedDays[4] = new CTimeTableValidationDay();
            _ValidatedDays[5] = new CTimeTableValidationDay();
            _ValidatedDays[6] = new CTimeTableValidationDay();

        }

        /// <summary>
        /// Writes the backing fields directly, so no property events fire and the loaded
        /// flexibility is not pushed through the setter. DataRow.Field&lt;int&gt; throws on DBNull,
        /// so those integer columns must hold values.
        /// </summary>
        private void LoadDBData(DataRow Dr)
        {

            this.id = Dr.Field<int>("idTime");
            _Name = Dr.Field<string>("timeName");
            _ShortName = Dr.Field<string>("timeShortName");
            _MaxOvertime_day = Dr.Field<int>("maxOvertime_day");
            _MaxOvertime_week = Dr.Field<int>("maxOvertime_week");
            _Hidden = Dr["hidden"].ToBool();
            _Flexibility = (ETimeFlexibility)Dr.Field<int>("flexTime");
            _PartialFlexAmount = Dr.Field<int>("maxFlexibility");
            _Weekly_RearrangeHours = Dr["weeklyRearrange"].ToBool();

            // Handlers are detached from the old segments before the list is replaced, so
            // discarded segments no longer raise events on this timetable.
            if (_Segments != null) foreach (CTS_TimeSegment seg in _Segments) seg.PropertyChanged -= OnSegmentPropertyChanged;

            LoadValidationDays();

            if (!Dr["segments"].IsDBNullOrNothing())
            {
                _Segments = new List<CTS_TimeSegment>();
                // AddSegments gives each deserialized segment the flexibility just loaded,
                // subscribes it, then runs ValidateHours and raises a "Segments" event.
                AddSegments(common.FromJson<CTS_TimeSegment[]>(Dr["segments"].ToString()).ToList());
            }
            else
            {
                _Segments = new List<CTS_TimeSegment>();
            }


            foreach (CTS_TimeSegment seg in _Segments)
            {
                // AddSegments has already subscribed each segment. Removing first and then adding
                // leaves exactly one subscription per segment.
                seg.PropertyChanged -= OnSegmentPropertyChanged;
                seg.PropertyChanged += OnSegmentPropertyChanged;
                foreach (CTS_TimeSegment_Day seg_day in seg.Days)
                    seg_day.Validate();

                seg.Validate();
            }
        }

        /// <summary>
        /// Used by Name and ShortName, so changes made during a reload stay silent.
        /// </summary>
        private void InvokePropertyChanged(string propertyName)
        {
            if (!IsReloading)
                Invoker(PropertyChanged, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Changes coming from a CTS_Allineamento sender are re-raised without revalidating
        /// anything.
        /// </summary>
        private void OnSegmentPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (sender is CTS_Allineamento)
            {
                Invoker(PropertyChanged, e);
                return;
            }

            if (e.PropertyName == "Type")
            {
                // Recomputes whether any segment is of type Pause, stopping at the first one
                // found. The result is pushed into every segment, and each segment is revalidated.
                _AutoBreakSegmentExists = false;
                foreach (CTS_TimeSegment seg in Segments)
                {
                    _AutoBreakSegmentExists = seg.Type == ESegmentType.Pause;
                    if (_AutoBreakSegmentExists) break;
                }
                foreach (CTS_TimeSegment seg in Segments)
                {
                    seg.AutoBreakSegmentExists = _AutoBreakSegmentExists;
                    seg.Validate();
                    ValidateHours();
                }

            }

            // ValidateHours writes ErrorMessage on segments, and this handler assigns
            // AutoBreakSegmentExists. Skipping those two names keeps such writes from starting
            // validation again when a segment reports them back.
            if (e.PropertyName != "ErrorMessage" && e.PropertyName != "AutoBreakSegmentExists") ValidateHours();
            Invoker(PropertyChanged, e);

        }

        #endregion

        #region PUBLIC INSTANCE METHODS

        /// <summary>
        /// The new segment takes the timetable's current flexibility and auto-break flag before the
        /// timetable is revalidated.
        /// </summary>
        public void AddSegment(CTS_TimeSegment Segment)
        {
            _Segments.Add(Segment);
            Segment.PropertyChanged += OnSegmentPropertyChanged;
            Segment.Flexibility = Flexibility;
            Segment.AutoBreakSegmentExists = _AutoBreakSegmentExists;
            OnMeSegmentCollecitonChanged();
        }

        /// <summary>
        /// Inside this method, Segments is the parameter, not the property. Every incoming segment
        /// is subscribed and configured first, then the whole list is appended, followed by a
        /// single validation and a single event.
        /// </summary>
        public void AddSegments(List<CTS_TimeSegment> Segments)
        {
            foreach (CTS_TimeSegment Segment in Segments)
            {
                Segment.PropertyChanged += OnSegmentPropertyChanged;
                Segment.Flexibility = Flexibility;
                Segment.AutoBreakSegmentExists = _AutoBreakSegmentExists;
            }

            _Segments.AddRange(Segments);
            OnMeSegmentCollecitonChanged();
        }

        public void RemoveSegment(CTS_TimeSegment Segment)
        {
            // Removing a segment that is not in the list changes nothing, but the timetable is
            // still revalidated and the event is still raised.
            _Segments.Remove(Segment);
            Segment.PropertyChanged -= OnSegmentPropertyChanged;
            OnMeSegmentCollecitonChanged();
        }

        public void ClearSegments()
        {
            foreach (CTS_TimeSegment seg in _Segments)
            {
                seg.PropertyChanged -= OnSegmentPropertyChanged;
            }
            _Segments.Clear();
            OnMeSegmentCollecitonChanged();
        }

        /// <summary>
        /// Every change to the segment list ends here: validity is recomputed before listeners hear
        /// about "Segments".
        /// </summary>
        public void OnMeSegmentCollecitonChanged()
        {
            ValidateHours();
            Invoker(PropertyChanged, new PropertyChangedEventArgs("Segments"));
        }

        /// <summary>
        /// Serializes the segment list with nulls omitted and reference loops skipped. On any
        /// exception the error is logged and null is returned, and Save then stores that null.
        /// </summary>
        public string Segments_to_json()
        {
            try
            {
                JsonSerializerSettings jss = new JsonSerializerSettings
                {
                    ObjectCreationHandling = ObjectCreationHandling.Auto,
                    NullValueHandling = NullValueHandling.Ignore,
                    MissingMemberHandling = MissingMemberHandling.Ignore,
                    ReferenceLoopHandling = ReferenceLoopHandling.Ignore
                };

                return common.ToJson(Segments, jss);
            }
            catch (Exception ex)
            {
                tsglobal.WriteException("Segments_to_Json", ex);
                return null;
            }
        }

        /// <summary>
        /// An id of 0 means a new row: the insert returns the generated key, which becomes this
        /// object's id, so a later Save updates that row. Values are passed in the order their
        /// placeholders appear in each statement. The method returns true unless an exception is
        /// thrown, and exceptions are not caught here.
        /// </summary>
        public bool Save(MySqlConnection cn)
        {
            System.Text.StringBuilder SQL = new System.Text.StringBuilder();
            string seg_text = Segments_to_json();

            if (id == 0)
            {
                SQL.Append("INSERT INTO ts_timetables (timeName, timeShortName, maxOvertime_day, maxOvertime_week, flexTime, maxFlexibility, segments, hidden, weeklyRearrange) \r\n                VALUES (@timeName, @timeSN, @mOT_day, @mOT_week, @flex, @maxFlex, @segments, @hidden, @weeklyRearrange);");
                id = mysql.Execute_ReturnInsert(SQL.ToString(), cn, Name, ShortName, MaxOvertime_day, MaxOvertime_week, Flexibility, PartialFlexAmount, seg_text, Hidden, Weekly_RearrangeHours);
            }
            else
            {
                SQL.Append("UPDATE ts_timetables SET timeName = @name, timeShortName = @timeSN, maxOvertime_day = @mOT_day, maxOvertime_week = @mOT_week, flexTime = @flex, maxFlexibility = @maxFlex, segments = @segments, hidden = @hidden, weeklyRearrange = @weeklyRearrange WHERE idTime = @id;");
                mysql.Execute(SQL.ToString(), cn, Name, ShortName, MaxOvertime_day, MaxOvertime_week, Flexibility, PartialFlexAmount, seg_text, Hidden, Weekly_RearrangeHours, id);
            }

            return true;
        }

        /// <summary>
        /// Opens a connection without a transaction for a single save and disposes it afterwards.
        /// </summary>
        public bool Save()
        {
            using (MySqlConnection cn = mysql.NewCN(transaction: false))
            {
                return Save(cn);
            }
        }

        /// <summary>
        /// An unsaved timetable (id 0) deletes nothing and still returns true. A database exception
        /// is logged and reported as false instead of being thrown.
        /// </summary>
        public bool Delete(MySqlConnection cn)
        {
            System.Text.StringBuilder SQL = new System.Text.StringBuilder();

            try
            {
                if (id != 0)
                {
                    SQL.Append("DELETE FROM ts_timetables WHERE idTime = @id;");
                    mysql.Execute(SQL.ToString(), cn, id);
                    SQL.Clear();
                }
            }
            catch (Exception ex)
            {
                tsglobal.WriteException("TimeTable Delete", ex);
                return false;
            }

            return true;
        }



        public bool Delete()
        {
            using (MySqlConnection cn = mysql.NewCN(transaction: false))
            {
                return Delete(cn);
            }
        }

        /// <summary>
        /// Does nothing for an unsaved timetable. IsReloading is set around LoadDBData to silence
        /// the notifications that honour it. Events raised directly, such as "Segments" from
        /// AddSegments, still fire.
        /// </summary>
        public void Reload(MySqlConnection cn)
        {
            if (id <= 0) return;

            IsReloading = true;
            LoadDBData(mysql.FillDT(cn, "SELECT * FROM ts_timetables where idTime = @ID" , id).Rows[0]);

            IsReloading = false;
        }

        public void Reload()
        {
            using (MySqlConnection cn = mysql.NewCN(transaction: false))
            {
                Reload(cn);
            }
        }

        /// <summary>
        /// Recomputes overall validity, stores it in _valid (the Valid property) and returns it. It
        /// also rebuilds ValidatedDays, sets error messages on segments, and calls CalculateTotals
        /// on valid lines.
        /// </summary>
        public bool ValidateHours()
        {
            _valid = true;
            try
            {
                foreach (CTS_TimeSegment seg in Segments)
                {
                    foreach (CTS_TimeSegment_Day seg_day in seg.Days)
                    {
                        if (!seg_day.Valid)
                            _valid = false;
                    }

                    // Valid segments have their message cleared here, so any message left after
                    // this pass was written by this run.
                    if (!seg.Valid)
                        _valid = false;
                    else
                        seg.ErrorMessage = "";
                }

                bool foundConflict = false;
                Dictionary<CTS_TimeSegment, List<string>> conflicting_segmentsD = new Dictionary<CTS_TimeSegment, List<string>>();
                Dictionary<CTS_TimeSegment, List<int>> conflicting_segmentsI = new Dictionary<CTS_TimeSegment, List<int>>();

                //Genero le linee orarie.
                int week_ValidTotalMinutes = 0;
                // One time line per generated day. Null entries are skipped below.
                CTS_TimeLine[] LinesToValidate = CTS_CalculationEngine.GenerateTimeLinesFromTimeTable(this, true);
                
                foreach (CTimeTableValidationDay i in _ValidatedDays) { i.Clear(); }

                // Shared by all lines. It turns true once any line has a positive-length chunk,
                // positive minutes including absence, or weekly flexibility under full_weekly. If
                // none does, the whole timetable is invalid at the end.
                bool _validflag = false;

                //Per ogni linea
                foreach (CTS_TimeLine line in LinesToValidate)
                {                    
                    if (line != null)
                    {
                        bool valid = true;
                        var validatedChunks = new List<CTS_TimeChunk>();
                        // Only StartService points are walked, in time order. Each point is paired
                        // with its PairedTimePoint to form one service chunk.
                        var TimePoints = line.TimePoints.Where(p => p.Type == ETimePointType.StartService).OrderBy(p => p.Time).ToArray();
                        int totalMinutes = 0;
                        int totalwithoutflexbreak = 0;

                        CTimeTableValidationDay day = _ValidatedDays[line.WeekDay.ToInt()];

                        //per ogni segmento
                        foreach (CTS_TimeTableTimePoint point in TimePoints)
                        {
                            var startPoint = point;

                            // A point with no parent segment, or an invalid one, makes the day
                            // invalid and adds nothing to its minutes.
                            if (startPoint.ParentSegment == null || !startPoint.ParentSegment.Valid)
                            {
                                valid = false;
                                continue;
                            }

                            var thisChunk = new CTS_TimeChunk(ref startPoint, ref startPoint.PairedTimePoint);

                            if (thisChunk.TotalMinutes() > 0)
                            {
                                //validiamo i chunk individuando sovrapposizioni
                                int ThisTotalMinutes;
                                foreach (var checkChunk in validatedChunks)
                                {
                                    // Each new chunk is compared only with chunks already accepted
                                    // on the same line. Both segments then record the day name and
                                    // the other segment's 1-based position. For example, an
                                    // overlap between the first and third segments gives the first
                                    // "3" and the third "1".
                                    if (checkChunk.IsInside(thisChunk))
                                    {                                       
                                        foundConflict = true;
                                        valid = false;

                                        string day_ = Moduli.Comune.APP.WriteDay(line.WeekDay);
                                        int segIndex1 = Segments.IndexOf(checkChunk.Segment) + 1;
                                        int segIndex2 = Segments.IndexOf(thisChunk.Segment) + 1;

                                        //Aggiungiamo l'errore agli elenci
                                        if (!conflicting_segmentsD.ContainsKey(checkChunk.Segment))
                                        {
                                            conflicting_segmentsD.Add(checkChunk.Segment, new List<string>());
                                            conflicting_segmentsI.Add(checkChunk.Segment, new List<int>());
                                        }

                                        if (!conflicting_segmentsD[checkChunk.Segment].Contains(day_)) conflicting_segmentsD[checkChunk.Segment].Add(day_);
                                        if (!conflicting_segmentsI[checkChunk.Segment].Contains(segIndex2)) conflicting_segmentsI[checkChunk.Segment].Add(segIndex2);

                                        if (!conflicting_segmentsD.ContainsKey(thisChunk.Segment))
                                        {
                                            conflicting_segmentsD.Add(thisChunk.Segment, new List<string>());
                                            conflicting_segmentsI.Add(thisChunk.Segment, new List<int>());
                                        }

                                        if (!conflicting_segmentsD[thisChunk.Segment].Contains(day_)) conflicting_segmentsD[thisChunk.Segment].Add(day_);
                                        if (!conflicting_segmentsI[thisChunk.Segment].Contains(segIndex1)) conflicting_segmentsI[thisChunk.Segment].Add(segIndex1);



                                    }
                                }
                                //Calcoliamo le ore giornaliere
                                ThisTotalMinutes = thisChunk.TotalMinutes();

                                //Se non ho una breaktime manuale allora posso sottrarre il minuto dal totale giornaliero
                                if (startPoint.HasFlexBreak)
                                {
                                    // A flexible break whose minimum service is longer than the
                                    // chunk marks the day invalid. Its duration is subtracted
                                    // either way: a 480-minute chunk with a 30-minute flexible
                                    // break adds 450.
                                    if (startPoint.FlexBreak.MinService.TotalMinutes > ThisTotalMinutes)
                                    {
                                        startPoint.ParentSegment.ErrorMessage = "il servizio minimo per la pausa eccede il servizio del giorno";
                                        valid = false;
                                    }
                                    ThisTotalMinutes -= startPoint.FlexBreak.BreakDuration.TotalMinutes.ToInt();
                                }

                                totalMinutes += ThisTotalMinutes;

                                //aggiungiamo il chunk a quelli validi
                                validatedChunks.Add(thisChunk);
                                _validflag = true;
                            }
                        }

                        //Aggiungo le ore di assenza alla giornata
                        totalMinutes += line.DayFlexibilityProperties.AbsenceValue;

                        if (!_validflag)
                        {                            
                            if (totalMinutes > 0)
                                _validflag = true;
                        }

                        //Aggiungo le ore di assenza alla settimana se possibile
                        if (line.Flexibility == ETimeFlexibility.full_weekly)
                        {
                            if (!_validflag)
                            {
                                if (line.WeekFlexibility > 0)
                                    _validflag = true;
                            }

                            // Only the absence values of full_weekly lines accumulate into the
                            // weekly total. This total is later compared with each segment's
                            // WeekMinutes.
                            week_ValidTotalMinutes += line.DayFlexibilityProperties.AbsenceValue;

                            if(line.WeekFlexibility<1)
                            {
                                if(Moduli.Comune.APP != null)
                                    line.SegmentDay.Parent.ErrorMessage = "Servizio settimanale non impostato";
                            }
                        }
                        
                        // Only auto breaks whose whole-minute duration is above 0 enter this
                        // block. Breaks whose minimum service exceeds the day total, or whose mode
                        // is straordinario, are left out of totalwithoutflexbreak.
                        foreach (CTS_AutoBreak break_chunk in line.AutoBreakChunks)
                        {
                            if (break_chunk.Duration.TotalMinutes.ToInt() > 0)
                            {
                                //Se la durata della pausa raggiunge o supera il totale giornaliero
                                if(break_chunk.Duration.TotalMinutes>=totalMinutes)
                                {
                                    //Solo e solamente se il servizio è in modalità full_weekly allora posso ragionare con le ore settimanali
                                    if (line.Flexibility == ETimeFlexibility.full_weekly)
                                    {
                                        // Under full_weekly, a break at least as long as the day's
                                        // minutes is an error only if it also exceeds the weekly
                                        // flexibility. A 30-minute break on a 20-minute day passes
                                        // when the weekly flexibility is 2400.
                                        if (line.WeekFlexibility < break_chunk.Duration.TotalMinutes)
                                        {
                                            if (Moduli.Comune.APP != null)
                                                break_chunk.Parent.ErrorMessage = Moduli.Comune.APP.WriteDay(line.WeekDay) + ": la pausa eccede la durata del servizio giornaliero";
                                            valid = false;
                                        }

                                        // 1439 is one minute short of a full day. A larger maximum
                                        // is only reported on the console and does not affect
                                        // validity.
                                        if(line.DayFlexibilityProperties.MaxFlexibility > 1439)
                                        {
                                            Console.WriteLine("Trying to insert a flexibility that exceed a day of duration");
                                        }
                                    }
                                    else
                                    {
                                        if (Moduli.Comune.APP != null)
                                            break_chunk.Parent.ErrorMessage = Moduli.Comune.APP.WriteDay(line.WeekDay) + ": la pausa eccede la durata del servizio giornaliero";
                                        valid = false;
                                    }
                                }

                                //Se il servizio minimo per determinare una pausa non è soddisfatto allora continuo
                                if (break_chunk.MinimumTime.TotalMinutes > totalMinutes || break_chunk.Parent.Pause_MinServiceMode == EPauseMinServiceMode.straordinario) continue;
                                // Only breaks whose minimum service is met and whose mode is not
                                // straordinario add to this sum.
                                totalwithoutflexbreak += break_chunk.Duration.TotalMinutes.ToInt();
                            }
                        }

                        //Se abbiamo delle autobreak (che non potranno essere flessibili)
                        if (valid && line.AutoBreakChunks.Count > 1 && totalwithoutflexbreak != 0 && totalwithoutflexbreak >= totalMinutes)
                        {
                            // Reached only when the line is still valid, has more than one auto
                            // break, and their counted durations reach the day's total. For
                            // example, two 30-minute breaks on a 60-minute day fail, and every
                            // break's owner gets the message.
                            foreach (CTS_AutoBreak br in line.AutoBreakChunks)
                            {
                                br.Parent.ErrorMessage = "Durata complessiva pause automatiche non valida";
                            }
                            valid = false;
                        }

                        if (valid)
                        {
                            // Totals are calculated and copied only for valid lines. An invalid
                            // line just marks its slot and the whole timetable as invalid.
                            line.CalculateTotals();
                            _ValidatedDays[line.WeekDay.ToInt()].TotalService = line.TotalService;
                            _ValidatedDays[line.WeekDay.ToInt()].StartTime = line.StartOfServiceTime;
                            _ValidatedDays[line.WeekDay.ToInt()].EndTime = line.EndOfServiceTime;
                            _ValidatedDays[line.WeekDay.ToInt()].TotalPause = line.TotalBreak;
                            _ValidatedDays[line.WeekDay.ToInt()].Valid = true;
                        }
                        else
                        {
                            _ValidatedDays[line.WeekDay.ToInt()].Valid = false;
                            _valid = false;
                        }
                    }
                }

                //Se riscontro conflitti ben setto un messaggio di errore
                if (foundConflict)
                {

                    foreach (CTS_TimeSegment seg in conflicting_segmentsD.Keys)
                    {
                        // Lists at most four day names, writes "..." at the fifth position and
                        // drops the rest. Repeats were kept out with Contains, so comparing with
                        // Last() finds the final name, which gets no comma after it. Two days A
                        // and B with positions 1 and 3 give "Conflitto orario tra segmenti (1,3)
                        // (A,B)".
                        string sortedDays = "(";
                        int cycle = 0;
                        foreach (string day in conflicting_segmentsD[seg])
                        {
                            if (cycle == 4)
                            {
                                sortedDays += "...";
                            }
                            else if (cycle > 4) break;
                            else sortedDays += day;

                            if (day != conflicting_segmentsD[seg].Last()) sortedDays += ",";
                            cycle += 1;
                        }
                        sortedDays += ")";


                        string sortedIndexes = "(";
                        foreach (int index in conflicting_segmentsI[seg])
                        {
                            sortedIndexes += index.ToString();
                            if (index != conflicting_segmentsI[seg].Last()) sortedIndexes += ",";
                        }
                        sortedIndexes += ")";

                        seg.ErrorMessage = "Conflitto orario tra segmenti " + sortedIndexes + " " + sortedDays;
                    }
                }

                foreach (CTS_TimeSegment seg in Segments)
                {
                    //verifichiamo che il segmento rispetti il servizio settimanale anche quando botta un conflitto
                    if (seg.Flexibility == ETimeFlexibility.full_weekly & seg.Type == ESegmentType.Time & week_ValidTotalMinutes < seg.WeekMinutes)
                    {
                        seg.ErrorMessage = "I giorni valorizzati (Valore) non coprono il Servizio Settimanale impostato";
                    }
                }

                if (!_validflag) _valid = false;
            }
            catch (Exception ex)
            {
                // Any exception during validation leaves the timetable invalid. The message is
                // only written to the console.
                _valid = false;
                Console.WriteLine("[ValidateHours TimeTable Ex]: " + ex.Message);
            }

            return _valid;
        }

        #endregion

        #region STATICS

        /// <summary>
        /// Builds a one-segment timetable from a legacy row. The old id is kept, so Save updates
        /// that id rather than inserting when it is not 0. The segment is added only if its own
        /// Validate succeeds, so a failing pattern yields a timetable with no segments.
        /// </summary>
        public static CTS_TimeTable ConvertOldTimeTables(DataRow OldTT)
        {
            string weekPattern = OldTT["weekTime"].ToString();
            string pausePattern = OldTT["weekPause"].ToString();

            CTS_TimeTable TT = new CTS_TimeTable();

            TT.id = OldTT["idTime"].ToInt();
            TT.Name = OldTT["timeName"].ToString();
            TT.ShortName = OldTT["timeShortName"].IsDBNullOrNothing() ? "" : OldTT["timeShortName"].ToString();
            // flexTime 1 becomes full_weekly and any other value becomes disabled; fixed old
            // timetables get a TimeWithPause segment, flexible ones a Time segment.
            TT.Flexibility = OldTT["flexTime"].ToInt() == 1 ? ETimeFlexibility.full_weekly : ETimeFlexibility.disabled;

            CTS_TimeSegment SoloTime;

            if (TT.Flexibility != ETimeFlexibility.disabled)
                SoloTime = new CTS_TimeSegment(ESegmentType.Time);
            else
                SoloTime = new CTS_TimeSegment(ESegmentType.TimeWithPause);

            // A legacy autoPause set to true means the pause needs no punch.
            SoloTime.Pause_PunchRequired = !OldTT["autoPause"].ToBool();

            // The old late-entry and early-exit tolerances and minimum overtimes become the pre
            // and post windows of the entry and exit alignments.
            SoloTime.allineamento_in.pre = OldTT["minOvertime_in"].ToInt();
            SoloTime.allineamento_in.post = OldTT["maxLateIn"].ToInt();
            SoloTime.allineamento_out.pre = OldTT["maxEarlyOut"].ToInt();
            SoloTime.allineamento_out.post = OldTT["minOvertime_out"].ToInt();


            for (int i = 0; i < 7; i++)
            {
                int DayIndex = i;
                // The legacy patterns run Monday to Sunday, while Days is indexed by DayOfWeek
                // value with Sunday as 0. Sunday (i 0) therefore reads block 6 and Monday (i 1)
                // reads block 0.
                if (DayIndex == DayOfWeek.Sunday.ToInt()) { DayIndex = 6; }
                else { DayIndex -= 1; }

                // Each day takes 8 characters: 4 for the start and 4 for the duration, both as
                // minutes from midnight. A block "04800480" gives start 08:00 and duration 8
                // hours. Both pattern strings must therefore hold at least 56 characters.
                int x = (DayIndex) * 8;
                TimeSpan start_t = new TimeSpan(0, weekPattern.Substring(x, 4).ToInt(), 0);
                TimeSpan tot_t = new TimeSpan(0, weekPattern.Substring(x + 4, 4).ToInt(), 0);
                TimeSpan start_p = new TimeSpan(0, pausePattern.Substring(x, 4).ToInt(), 0);
                TimeSpan tot_p = new TimeSpan(0, pausePattern.Substring(x + 4, 4).ToInt(), 0);
                
                SoloTime.Days[i].ServiceChunk.StartTime = start_t;
                SoloTime.Days[i].ServiceChunk.Duration = tot_t;
                
                SoloTime.Days[i].BreakChunk.StartTime = start_p;
                SoloTime.Days[i].BreakChunk.Duration = tot_p;
            }

            if (SoloTime.Validate()) TT.AddSegment(SoloTime);

            // These are set after the segment is added and go through setters that only raise
            // events.
            TT.MaxOvertime_day = OldTT["maxOvertime_day"].ToInt();
            TT.MaxOvertime_week = OldTT["maxOvertime_week"].ToInt();

            return TT;
        }

        #endregion


    }
}
