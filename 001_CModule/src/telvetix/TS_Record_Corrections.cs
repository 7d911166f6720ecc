using System;

namespace telvetix
{
    /// <summary>
    /// A record of the corrections required, if any.
    /// </summary>
    public class TS_Record_Corrections
    {
        #region private
        private DateTime _logTime;
        private ts_directions _logAction;
        #endregion
        #region Properties
        /// <summary>
        /// The time / action that the record was corrected to.
        /// </summary>
        public DateTime logTime {
            get { return this._logTime; }
            // Seconds are truncated, so 08:15:42 is stored as 08:15:00; milliseconds are not
            // cleared.
            set
            {
                // never set the seconds
                if (value.Second != 0)
                {
                    value = value.AddSeconds(-value.Second);
                }
                this._logTime = value;
            }
        }

        /// <summary>
        /// The action associated with the updated record / time.
        /// </summary>
        public ts_directions logAction {
            get { return this._logAction; }
            set
            {
                this._logAction = value;
            }
        }

        /// <summary>
        /// The calculation state of the record.
        /// </summary>
        public RecordCalculationState CalculationState { get; set; }

        /// <summary>
        /// Returns true if the record needs a correction action.
        /// </summary>
        public bool HasCorrection
        {
            get {
                return Action != RecordCorrectionAction.none;
            }
        }

        /// <summary>
        /// A message that is associated with the correction for more information
        /// when it is required.
        /// </summary>
        public string Message { get; set; }

        /// <summary>
        /// Returns the correction action that is required.
        /// </summary>
        public RecordCorrectionAction Action { get; set; } = RecordCorrectionAction.none;
        #endregion
        #region Constructors
        public TS_Record_Corrections()
        {
        }
        #endregion
    }
}
