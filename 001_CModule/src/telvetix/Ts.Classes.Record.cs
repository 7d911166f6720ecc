using CModule.Devices;
using Devart.Data.MySql;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;

namespace telvetix
{
    /// <summary>
    /// Record di presenza
    /// </summary>
    public class TS_Record : IComparable<TS_Record>
    {

        [JsonIgnore]
        public const string languageSection = "Ts_record";

        /// <summary>
        /// Set only from the history count when a record is loaded. Nothing in this class sets it
        /// when properties change.
        /// </summary>
        bool _IsModified;

        /// <summary>
        /// ID del log
        /// </summary>
        public int idLog { get; set; }
        /// <summary>
        /// id dell'utente che ha generato il record
        /// </summary>
        public int idUser { get; set; }
        int _logCode;
        DateTime _logTime;
        ts_directions _logAction;
        public int logMode { get; set; }
        /// <summary>
        /// il device id che ha creato il log
        /// </summary>
        public int deviceNum { get; set; }
        /// <summary>
        /// Non usato
        /// </summary>
        public string tmp1 { get; set; }
        /// <summary>
        /// Non usato
        /// </summary>
        public string tmp2 { get; set; }
        /// <summary>
        /// Non usato
        /// </summary>
        public string tmp3 { get; set; }
        /// <summary>
        /// Set only by the constructors and the Fill methods. RecordState has no setter.
        /// </summary>
        RecordSource recordState;

        /// <summary>
        /// Oggetto contenente le informazioni extra (o null se non ce ne sono)
        /// </summary>
        public TS_Record_extra ExtraInfo { get; set; }
        /// <summary>
        /// Oggetto contenente le informazioni geolocalizzate (o null se non ce ne sono)
        /// </summary>
        public ts_geoloc GeoInfo { get; set; }
        /// <summary>
        /// Indica se il record è stato modificato dall'utente
        /// </summary>
        public bool IsModified
        {
            get
            {
                return _IsModified;
            }
        }
        /// <summary>
        /// Order 9999 makes Corrections serialize last.
        /// </summary>
        [JsonProperty(Order = 9999)]
        public TS_Record_Corrections Corrections { get; set; }
        /// <summary>
        /// Indica se il record deve essere considerato nei calcoli
        /// </summary>
        public bool Valid { get; set; }
        /// <summary>
        /// Codice di causale per il record
        /// </summary>
        public int logCode
        {
            get
            {
                return _logCode;
            }
            set
            {
                _logCode = value;
            }
        }
        /// <summary>
        /// Data e ora del record
        /// </summary>
        public DateTime logTime
        {
            get
            {
                return _logTime;
            }
            // Writes through to Corrections.logTime as well. Corrections must exist before this
            // setter runs, which is why Sub_New creates it first.
            set
            {
                _logTime = value;
                Corrections.logTime = value;
            }
        }
        /// <summary>
        /// Tipo del record (Entrata, Uscita...)
        /// </summary>
        public ts_directions logAction
        {
            get
            {
                // A value missing from ts_directions, for example an unknown integer cast from the
                // database, reads back as OpenDoor.
                if (!Enum.IsDefined(typeof(ts_directions), _logAction))
                {
                    return ts_directions.OpenDoor;
                }
                else
                {
                    return _logAction;
                }
            }
            set
            {
                _logAction = value;
                // Copies the getter's result, so an undefined value is stored in Corrections as
                // OpenDoor.
                Corrections.logAction = this.logAction;
            }
        }
        /// <summary>
        /// Indica se è un record reale o è immaginario (coperture meridiane e break)
        /// </summary>
        public RecordSource RecordState
        {
            get
            {
                return recordState;
            }
        }
        [JsonIgnore]
        IWorkCode _WorkCode;
        /// <summary>
        /// Oggetto codice di commessa per il record
        /// </summary>
        [JsonIgnore]
        public IWorkCode WorkCode { get { return _WorkCode; } set { _WorkCode = value; } }

        /// <summary>
        /// Giorno del record
        /// </summary>
        public DateTime Day
        {
            get
            {
                // Uses the corrected time, not logTime. The two differ once a correction has
                // changed the time.
                return Corrections.logTime.Date;
            }
        }
        public string WriteAction
        {
            get
            {
                return TransWriteAction(logAction);
            }
        }
        public string WriteCorrectedAction
        {
            get
            {
                return TransWriteAction(Corrections.logAction);
            }
        }
        string TransWriteAction(ts_directions LogAct)
        {
            switch (LogAct)
            {
                case ts_directions.Entrance:
                    return CModule.tsglobal.GFG("Entrata");
                case ts_directions.Exit:
                    return CModule.tsglobal.GFG("Uscita");
                default:
                    return CModule.tsglobal.GFG("Apriporta");
            }
        }

        /// <summary>
        /// Corrections has to be created before logTime and logAction are set, because both setters
        /// write into it.
        /// </summary>
        void Sub_New()
        {
            Corrections = new TS_Record_Corrections();
            idLog = 0;
            idUser = 0;
            logTime = DateTime.Now;
            logAction = ts_directions.Entrance;
            logCode = 0;
            logMode = 0;
            deviceNum = 0;
            Valid = true;
            tmp1 = "";
            tmp2 = "";
            tmp3 = "";
            ExtraInfo = null;
            GeoInfo = null;
            recordState = RecordSource.Undefined;
            Corrections.CalculationState = RecordCalculationState.Valid;
            _IsModified = false;
        }

        public TS_Record() : base()
        {
            Sub_New();
        }

        public TS_Record(ref MySqlConnection Conn, string RecordID) : base()
        {
            NewFromDB(Conn, RecordID);
        }

        public TS_Record(string RecordID) : base()
        {
            using (MySqlConnection cn = ToolKit.mysql.NewCN(true))
            {
                NewFromDB(cn, RecordID);
            }
        }

        /// <summary>
        /// The state is set to UserGenerated before the load, and FillFromDR sets it to
        /// UserGenerated again. If the id does not parse, the record keeps its defaults.
        /// </summary>
        void NewFromDB(MySqlConnection Conn, string RecordID)
        {
            Sub_New();
            recordState = RecordSource.UserGenerated;
            int recID = 0;
            if (int.TryParse(RecordID, out recID))
            {
                GetRecord(Conn, recID);
            }
        }


        [JsonConstructor()]
        public TS_Record(RecordSource RecordState) : base()
        {
            Sub_New();
            recordState = RecordState;
        }

        /// <summary>
        /// Replica il record (utile nei record virtuali da calendario che devono essere convertiti in record effettivi)
        /// </summary>
        /// <returns>TS_Record</returns>
        public TS_Record Clone()
        {
            // A shallow copy that gets new, empty Corrections. The copy's Corrections does not
            // receive this record's logTime or logAction until they are set again.
            TS_Record Cl = (TS_Record)this.MemberwiseClone();
            Cl.Corrections = new TS_Record_Corrections();
            return Cl;
        }

        public bool GetRecord(int LogID)
        {
            using (MySqlConnection cn = ToolKit.mysql.NewCN(true))
            {
                return GetRecord(cn, LogID);
            }
        }

        /// <summary>
        /// Returns false when the row is missing or the query fails. In both cases only the message
        /// is written to the console.
        /// </summary>
        public bool GetRecord(MySqlConnection Conn, int LogID)
        {
            try
            {
                // COUNT(h.id) is used together with GROUP BY r.idLog, so the history count comes
                // back as one row.
                DataRow dr = ToolKit.mysql.FillDR("SELECT r.*, e.id as ExtraID, e.logNote, e.showNote, g.id as GeoID, g.accuracy, g.latitude, g.longitude, Count(h.id) as history FROM ts_records r " +
                    "LEFT OUTER JOIN ts_records_history h on r.idLog = h.idLog " +
                    "Left OUTER JOIN ts_records_extra e ON r.idLog = e.idLog " +
                    "Left OUTER JOIN ts_records_geoloc g ON r.idLog = g.idLog " +
                    "WHERE r.idlog = @id GROUP BY r.idLog LIMIT 1", Conn, LogID);

                if (dr is not null)
                {
                    FillFromDR(dr, RecordExtraInformation.GetExtra | RecordExtraInformation.GetGeo | RecordExtraInformation.GetHistory);
                    return true;
                }
                else
                {
                    throw new Exception(CModule.tsglobal.GLS(languageSection, "GetRecord_ex"));
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(string.Format("EX GetRecord[id:{0}] {1}", LogID, ex.Message));
                return false;
            }
        }

        public void FillFromDR(DataRow record_dr, RecordExtraInformation ExtraData, RecordSource RecState)
        {

            idLog = record_dr.Field<int>("idLog");
            idUser = record_dr.Field<int>("IdUser");
            logTime = record_dr.Field<DateTime>("logtime");
            logAction = (ts_directions)record_dr.Field<int>("LogAction");
            logCode = record_dr.Field<int>("LogCode");
            logMode = record_dr.Field<int>("LogMode");
            deviceNum = ToolKit.common.IsDBNullOrNothing(record_dr["DeviceNum"]) ? 0 : record_dr.Field<int>("DeviceNum");
            Valid = ToolKit.extensions.ToBool(record_dr["Valid"]);
            tmp1 = "";
            tmp2 = "";
            tmp3 = "";
            recordState = RecState;

            // The history column has to be in the source row whenever GetHistory is requested.
            if (ExtraData.HasFlag(RecordExtraInformation.GetHistory))
                _IsModified = record_dr.Field<long>("history") > 0;

            // When the Extra or Geo flag is off, or the join found no row, ExtraInfo or GeoInfo
            // keeps its previous value.
            if (ExtraData.HasFlag(RecordExtraInformation.GetExtra) && !ToolKit.common.IsDBNullOrNothing(record_dr["ExtraID"]))
                ExtraInfo = new TS_Record_extra(record_dr.Field<int>("ExtraID"), idLog, record_dr.Field<string>("LogNote"), ToolKit.extensions.ToBool(record_dr["ShowNote"]));

            if (ExtraData.HasFlag(RecordExtraInformation.GetGeo) && !ToolKit.common.IsDBNullOrNothing(record_dr["GeoID"]))
                GeoInfo = new ts_geoloc()
                {
                    Accuracy = record_dr.Field<string>("accuracy"),
                    Longitude = record_dr.Field<string>("longitude"),
                    Latitude = record_dr.Field<string>("latitude"),
                    id = record_dr.Field<int>("GeoID"),
                    idLog = idLog
                };
        }

        public void FillFromDataReader(MySqlDataReader record_dr, RecordExtraInformation ExtraData, RecordSource RecState)
        {
            idLog = record_dr.GetInt32("idLog");
            idUser = record_dr.GetInt32("IdUser");
            logTime = record_dr.GetDateTime("logtime");
            logAction = (ts_directions)record_dr.GetInt32("LogAction");
            logCode = record_dr.GetInt32("LogCode");
            logMode = record_dr.GetInt32("LogMode");
            deviceNum = ToolKit.common.IsDBNullOrNothing(record_dr["DeviceNum"]) ? 0 : record_dr.GetInt32("DeviceNum");
            Valid = record_dr.GetBoolean("Valid");
            tmp1 = "";
            tmp2 = "";
            tmp3 = "";
            recordState = RecState;

            if (ExtraData.HasFlag(RecordExtraInformation.GetHistory))
                _IsModified = record_dr.GetInt64("history") > 0;

            if (ExtraData.HasFlag(RecordExtraInformation.GetExtra) && !ToolKit.common.IsDBNullOrNothing(record_dr["ExtraID"]))
                ExtraInfo = new TS_Record_extra(record_dr.GetInt32("ExtraID"), idLog, record_dr.GetString("LogNote"), record_dr.GetBoolean("ShowNote"));

            if (ExtraData.HasFlag(RecordExtraInformation.GetGeo) && !ToolKit.common.IsDBNullOrNothing(record_dr["GeoID"]))
                GeoInfo = new ts_geoloc()
                {
                    Accuracy = record_dr.GetString("accuracy"),
                    Longitude = record_dr.GetString("longitude"),
                    Latitude = record_dr.GetString("latitude"),
                    id = record_dr.GetInt32("GeoID"),
                    idLog = idLog
                };
        }

        public void FillFromDR(DataRow record_dr)
        {
            // The history count is not read by default, so IsModified keeps its previous value.
            FillFromDR(record_dr, RecordExtraInformation.GetExtra | RecordExtraInformation.GetGeo, RecordSource.UserGenerated);
        }

        public void FillFromDR(DataRow record_dr, RecordExtraInformation ExtraData)
        {
            FillFromDR(record_dr, ExtraData, RecordSource.UserGenerated);
        }

        /// <summary>
        /// Crea un record di storico delle variazioni fatte dall'utente (Aggiornamento evento selezionato)
        /// </summary>
        /// <param name="Conn">Connessione SQL</param>
        /// <param name="ProfileID">ID profilo dell'utente</param>
        public bool SQLUpdate(MySqlConnection Conn, int ProfileID)
        {
            #region Controllo duplicati
            int idLog_trovato = 0;
            if (DoesDuplicateRecordExist(Conn, ref idLog_trovato, true))
                return false;
            #endregion

            #region controllo se inserito in storico e aggiorno tabella
            using (MySqlDataReader Reader = ToolKit.mysql.Reader("Select * From Ts_Records where IdLog = @IdLog", Conn, idLog))
            {
                // The Read result is not checked. The two Execute calls run without Conn and
                // without a transaction.
                Reader.Read();
                ToolKit.mysql.Execute("INSERT INTO ts_records_history (idLog, Iduser, logTime, logAction, logCode, LogMode, DeviceNum, valid, editBy) VALUES (@IdLog, @Iduser, @Logtime, @LogAction, @Logcode, @logMode, @deviceNum, @valid, @editBy)", Reader["idLog"], Reader["idUser"], Reader["logTime"], Reader["logAction"], Reader["logCode"], Reader["logMode"], Reader["deviceNum"], Reader["valid"], ProfileID);
                ToolKit.mysql.Execute("UPDATE ts_records SET logTime = @logTime, logAction = @logAction, logCode = @logCode, logMode = @logMode, deviceNum = @deviceNum, valid = @valid WHERE idLog = @idLog", logTime, ToolKit.extensions.ToInt(this.logAction), logCode, logMode, deviceNum, Valid, idLog);
            }
            #endregion

            return true;
        }

        public bool SQLUpdate(int ProfileID)
        {
            bool bln = false;
            using (MySqlConnection cn = ToolKit.mysql.NewCN(true))
            {
                bln = SQLUpdate(cn, ProfileID);
            }
            return bln;
        }

        /// <summary>
        /// Verifica se esiste già un record dello stesso utente con lo stesso orario
        /// </summary>
        /// <param name="idLog_trovato">Nel caso di duplicato il parametro ritorna l'ID del record trovato</param>
        /// <param name="verbose">Specifica se scrivere un mex di errore nel caso ci sia un duplicato</param>
        /// <returns>Vero o falso se è presente un record duplicato</returns>
        public bool DoesDuplicateRecordExist(ref int idLog_trovato, bool verbose = true)
        {
            using (MySqlConnection Conn = ToolKit.mysql.NewCN(false))
            {
                return DoesDuplicateRecordExist(Conn, ref idLog_trovato, verbose);
            }
        }

        public bool DoesDuplicateRecordExist(MySqlConnection Cn, ref int idLog_trovato, bool verbose = true)
        {
            #region Controllo duplicati
            // This query does not pass Cn. Matching excludes this record's own idLog, so an
            // existing record is not counted as a duplicate of itself.
            object scalar = ToolKit.mysql.Scalar("Select idLog From ts_records Where IdUser = @IdUser And logtime = @LogTime And idLog <> @idLog", idUser, logTime, idLog);
            if (scalar is not null)
            {
                int tmpIdLog = 0;
                // If the value does not parse, idLog_trovato keeps the value the caller passed in.
                if (int.TryParse(scalar.ToString(), out tmpIdLog))
                {
                    idLog_trovato = tmpIdLog;
                }
                if (verbose)
                {
                    MessageBox.Show(CModule.tsglobal.GLS(languageSection, "DoesDuplicateRecordExist_msgbox"), CModule.tsglobal.GLS(languageSection, "DoesDuplicateRecordExist_msgbox_caption"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                }
                return true;
            }
            #endregion
            return false;
        }

        /// <summary>
        /// Inserts the record and, if use_shadow is set, a ts_records_shadow row, both in one
        /// transaction. With use_shadow, a duplicate is not inserted again; its existing idLog is
        /// the one written to the shadow table and assigned to this record.
        /// </summary>
        public bool SQLInsert(MySqlConnection cn, bool use_shadow = false, bool NoPopups = false, bool checkForDuplicates = true)
        {
            bool success = false;
            int idLog_trovato = 0;
            // A message box is shown only when neither use_shadow nor NoPopups is set.
            bool DuplicateFound = checkForDuplicates && DoesDuplicateRecordExist(cn, ref idLog_trovato, verbose: !use_shadow & !NoPopups);

            if (DuplicateFound && !use_shadow)
            {
                return false;
            }

            if (cn.State != ConnectionState.Open) { cn.Open(); }

            MySqlTransaction tr = cn.BeginTransaction();
            try
            {
                if (!DuplicateFound)
                {
                    MySqlCommand comm = cn.CreateCommand();
                    comm.CommandText = "INSERT INTO ts_records (idUser, logTime, logAction, logCode, logMode, deviceNum, valid) VALUES (@idUser, @logTime, @logAction, @logCode, @logMode, @deviceNum, @valid)";
                    ToolKit.mysql.AssignSQLParameters(ref comm, idUser, logTime, ToolKit.extensions.ToInt(logAction), logCode, logMode, deviceNum, Valid);
                    comm.Transaction = tr;

                    comm.ExecuteNonQuery();
                    // InsertId is the new auto-increment key. It is assigned to idLog only after
                    // the commit.
                    idLog_trovato = (int)comm.InsertId;
                }

                if (use_shadow && idLog_trovato > 0)
                {
                    MySqlCommand comm_shadow = cn.CreateCommand();
                    comm_shadow.CommandText = "INSERT INTO ts_records_shadow (idLog, idUser, logTime) VALUES (@idLog, @idUser, @logTime)";
                    ToolKit.mysql.AssignSQLParameters(ref comm_shadow, idLog_trovato, idUser, logTime);
                    comm_shadow.Transaction = tr;

                    comm_shadow.ExecuteNonQuery();
                }

                tr.Commit();
                idLog = idLog_trovato;
                success = true;
            }
            catch
            {
                tr.Rollback();
                success = false;
            }
            finally
            {
                tr.Dispose();
            }

            return success;
        }

        /// <summary>
        /// Crea un record (solo per eventi generati dall' utente) a database. (Nella connessione usa anche un DB ombra se impostato nell apposito campo)
        /// </summary>
        /// <param name="use_shadow">Farà utilizzare la connessione sul DB ombra se impostato</param>
        /// <param name="checkForDuplicates">Verifica se non ci sono eventi in stesso orario</param>
        /// <returns>Vero se il record è stato inserito</returns>
        public bool SQLInsert(bool use_shadow = false, bool NoPopups = false, bool checkForDuplicates = true)
        {
            bool bln = false;
            using (MySqlConnection cn = ToolKit.mysql.NewCN(false))
            {
                bln = SQLInsert(cn, use_shadow, NoPopups, checkForDuplicates);
            }
            return bln;
        }

        public string WriteDeviceName(Dictionary<int, string> devices_dictionary, MySqlConnection cn = null)
        {
            // Device 0 always gives an empty name. A device missing from the dictionary is shown
            // by its number, for example 12 becomes "[12]".
            string deviceName = devices_dictionary.ContainsKey(deviceNum) ? devices_dictionary[deviceNum] : "";

            if (deviceNum == 0)
            {
                deviceName = "";
            }
            else if (deviceName == "")
            {
                deviceName = string.Format("[{0}]", deviceNum);
            }

            // controllo dispositivo per eventi virtuali
            if (deviceName.Length == 0 && logMode == (int)TS_RecordMode.Cloud)
            {
                bool dispose_cn = false;
                if (cn is null)
                {
                    cn = ToolKit.mysql.NewCN(true);
                    dispose_cn = true;
                }

                try
                {
                    object obj_Device = ToolKit.mysql.Scalar("SELECT logDevice FROM ts_records_pending WHERE idLog = @idlog", cn, idLog);
                    if (!ToolKit.common.IsDBNullOrNothing(obj_Device))
                    {
                        deviceName = obj_Device.ToString();
                    }
                }
                finally
                {
                    // Only a connection opened by this method is disposed; one passed in by the
                    // caller is left open.
                    if (dispose_cn) { cn.Dispose(); }
                }
            }

            return deviceName;
        }

        /// <summary>
        /// Imposta la direzione del record in base al device
        /// </summary>
        public void SetDirection(ts_directions direction = ts_directions.OpenDoor, TS_Device device = null)
        {
            if (device is null)
            {
                logAction = direction;
                return;
            }

            // A device set to entrance, exit or open overrides the direction passed in. For
            // manual, auto or any other setting, the passed direction is used.
            switch (device.direction)
            {
                case device_direction.entrance: logAction = ts_directions.Entrance; break;
                case device_direction.exit: logAction = ts_directions.Exit; break;
                case device_direction.open: logAction = ts_directions.OpenDoor; break;
                case device_direction.manual:
                case device_direction.auto:
                default: logAction = direction; break;
            }
        }

        public void SetWorkcode(TS_Device device = null)
        {
            if (device is null)
                return;

            switch (device.workcode_mode)
            {
                case EDeviceWorkcodeMode.force_always:
                    logCode = (int)device.workcode_value;
                    break;
                case EDeviceWorkcodeMode.force_if_unset:
                    // A code of 0 or below counts as unset. For example, logCode 0 becomes the
                    // device's workcode_value, while logCode 5 is kept.
                    if (logCode <= 0)
                    {
                        logCode = (int)device.workcode_value;
                    }
                    break;
            }
        }

        /// <summary>
        /// Confronta l'ora di un record con quella di un altro record. Serve per l'ordinamento cronologico dei record.
        /// </summary>
        /// <param name="other">
        /// Il record da comparare.
        /// </param>
        /// <returns>
        /// -1 se l'ora del record corrente è maggiore di quella del record comparato, 1 se è minore.
        /// A parità di orario ritorna 0 se i record sono della stessa tipologia, altrimenti viene messo prima il record con tipologia di valore inferiore.
        /// </returns>
        public int CompareTo(TS_Record other)
        {
            // Sorts later times first, so the newest record comes first. At equal times, the
            // record with the lower logAction comes first.
            if (this > other)
            {
                return -1;
            }
            else if (this == other)
            {
                if (other.logAction == this.logAction)
                    return 0;
                else
                    return (int)other.logAction > (int)this.logAction ? -1 : 1;
            }
            else
            {
                return 1;
            }
        }

        /// <returns>
        /// true se l'ora del record del primo operando  e` maggiore a quella del record del secondo operando
        /// </returns>
        public static bool operator >(TS_Record RecordOne, TS_Record RecordTwo)
        {
            return RecordOne.logTime > RecordTwo.logTime;
        }

        /// <returns>
        /// true se l'ora del record del primo operando e` minore a quella del record del secondo operando
        /// </returns>
        public static bool operator <(TS_Record RecordOne, TS_Record RecordTwo)
        {
            return RecordOne.logTime < RecordTwo.logTime;
        }

        /// <returns>
        /// true se l'ora del record del primo operando e` maggiore o uguale a quella del record del secondo operando
        /// </returns>
        public static bool operator >=(TS_Record RecordOne, TS_Record RecordTwo)
        {
            return RecordOne.logTime >= RecordTwo.logTime;
        }

        /// <returns>
        /// true se l'ora del record del primo operando e` minore o uguale a quella del record del secondo operando
        /// </returns>
        public static bool operator <=(TS_Record RecordOne, TS_Record RecordTwo)
        {
            return RecordOne.logTime <= RecordTwo.logTime;
        }

        /// <returns>
        /// true se l'ora del record del primo operando e` uguale a quella del record del secondo operando
        /// </returns>
        public static bool operator ==(TS_Record RecordOne, TS_Record RecordTwo)
        {
            // These operators compare logTime only and are not null-safe: a null operand throws,
            // including a comparison such as record == null.
            return RecordOne.logTime == RecordTwo.logTime;
        }

        /// <returns>
        /// true se l'ora del record del primo operando e` diversa a quella del record del secondo operando
        /// </returns>
        public static bool operator !=(TS_Record RecordOne, TS_Record RecordTwo)
        {
            return RecordOne.logTime != RecordTwo.logTime;
        }

        /// <summary>
        /// Scrive un orario corretto
        /// </summary>
        public string WriteRecordTime()
        {
            return Corrections.logTime.ToString("HH:mm");
        }

        /// <summary>
        /// Descrizione del record per la commessa (usato nei controlli delle commesse)
        /// </summary>
        public override string ToString()
        {
            // The text opens "(" and never closes it.
            string tmp = this.RecordState == RecordSource.VirtualCalendar ? "v - " : "";
            return "(" + tmp + WriteAction + " " + Corrections.logTime.ToString("dd/MM/yyyy HH:mm:ss");
        }

        public void ChangeRecordState(RecordStateUpdate State)
        {
            string engineSection = "CalculationEngine";
            switch (State)
            {
                case RecordStateUpdate.Invalidate:
                    this.Corrections.CalculationState = RecordCalculationState.Invalid;
                    this.Corrections.Message = CModule.tsglobal.GPS(engineSection, "LE_logErr", this.Corrections.logTime.ToString("HH:mm"));
                    break;
                case RecordStateUpdate.Pair:
                    this.Corrections.CalculationState = RecordCalculationState.Pair;
                    break;
                case RecordStateUpdate.FlipEnter:
                    this.Corrections.Action = RecordCorrectionAction.flippedEnter;
                    this.Corrections.logAction = ts_directions.Entrance;
                    this.Corrections.Message = CModule.tsglobal.GPS(engineSection, "LE_corrIN", this.Corrections.logTime.ToString("HH:mm"));
                    break;
                case RecordStateUpdate.FlipExit:
                    this.Corrections.Action = RecordCorrectionAction.flippedExit;
                    this.Corrections.logAction = ts_directions.Exit;
                    this.Corrections.Message = CModule.tsglobal.GPS(engineSection, "LE_corrOut", this.Corrections.logTime.ToString("HH:mm"));
                    break;
                case RecordStateUpdate.WorkCodeNotAuthorized:
                    this.Corrections.CalculationState = RecordCalculationState.NotAuthorized;
                    // WorkCode must not be null here, or reading its Number throws.
                    this.Corrections.Message = CModule.tsglobal.GPS(engineSection, "LE_WcInvalid", this.Corrections.logTime.ToString("HH:mm"), this.WorkCode.Number);
                    break;
                case RecordStateUpdate.SingleRecord:
                    this.Corrections.CalculationState = RecordCalculationState.Invalid;
                    this.Corrections.Message = CModule.tsglobal.GPS(engineSection, "LE_SingleLog", this.Corrections.logTime.ToString("HH:mm"));
                    break;
                case RecordStateUpdate.NotForService:
                    this.Corrections.CalculationState = RecordCalculationState.NotAuthorized;
                    break;
                // Generated and BreakGenerated leave the record's correction state unchanged.
                case RecordStateUpdate.Generated:
                case RecordStateUpdate.BreakGenerated:
                default:
                    break;
            }
        }

    }
}
