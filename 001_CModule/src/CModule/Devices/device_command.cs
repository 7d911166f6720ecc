/*
 * Records the per-user outcome of one device command and wraps an optional background worker.
 * dev_userCmd_result keeps one row per distinct user id and a dictionary from user id to that
 * row's index. SetSuccess, SetFailed and SetValue use the dictionary to find and mark the row, and
 * the counters and Success read the rows. BGW_controller lets callers report progress and check
 * for cancellation whether or not a worker was supplied.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using ToolKit;
using telvetix;
using zkemkeeper;

namespace CModule.Devices {
    public class dev_userCmd_result {
        public List<device_cmd_result_row> rows;
        /// <summary>
        /// Maps idUser to its index in rows. Only the list constructor fills it, so an instance
        /// built with the command alone never matches a user in SetValue.
        /// </summary>
        Dictionary<int, int> drows;
        private Edevice_command _command;

        public Edevice_command command {
            get {
                return _command;
            }
        }


        public dev_userCmd_result(Edevice_command command) {
            this._command = command;
            this.rows = new List<device_cmd_result_row>();
            this.drows = new Dictionary<int, int>();
        }

        public dev_userCmd_result(Edevice_command command, List<CTS_User> users) {
            this._command = command;
            this.rows = new List<device_cmd_result_row>();
            this.drows = new Dictionary<int, int>();
            if (users.Count > 0)
                for (int i = 0; i < users.Count; i++) {
                    // Duplicate ids are skipped: users with ids 7, 7 and 9 give two rows, not
                    // three.
                    if (!drows.ContainsKey(users[i].idUser)) {
                        this.rows.Add(new device_cmd_result_row(command, users[i].idUser));
                        this.drows.Add(users[i].idUser, this.rows.Count - 1);
                    }
                }

        }

        public int CountSuccess { get { return rows.Where(x => x.result == e_device_cmd_result.success).Count(); } }
        public int CountFailed { get { return rows.Where(x => x.result == e_device_cmd_result.failed).Count(); } }
        /// <summary>
        /// Counts failed rows plus rows still undefined, meaning users that were never marked.
        /// </summary>
        public int CountTotalFailed { get { return rows.Where(x => x.result != e_device_cmd_result.success).Count(); } }
        public int CountSkipped { get { return rows.Where(x => x.result == e_device_cmd_result.undefined).Count(); } }

        public void SetSuccess(CTS_User user) {
            SetValue(user, e_device_cmd_result.success);
        }
        public void SetFailed(CTS_User user) {
            SetValue(user, e_device_cmd_result.failed);
        }

        public void SetValue(CTS_User user, e_device_cmd_result state) {
            // A null user or an id of 0 is ignored.
            if (user == null || user.idUser == 0)
                return;
            try {
                // An id with no row throws KeyNotFoundException, which is swallowed, so the call
                // does nothing.
                rows[drows[user.idUser]].result = state;
            } catch { }
        }

        public bool Success {
            get {
                // True when there are no rows at all, since 0 equals 0.
                return this.rows.Where(x => x.result == e_device_cmd_result.success).Count() == rows.Count;
            }
        }
    }

    public class device_cmd_result_row {
        public int id;
        private Edevice_command _command;
        public Edevice_command command {
            get {
                return _command;
            }
        }

        public e_device_cmd_result result;
        public Object[] data;

        public device_cmd_result_row(Edevice_command command, int id) {
            this._command = command;
            this.id = id;
            this.result = e_device_cmd_result.undefined;
        }
    }

    public class BGW_controller {
        private System.ComponentModel.BackgroundWorker bgw;
        public BGW_controller(System.ComponentModel.BackgroundWorker bgw) {
            this.bgw = bgw;
        }
        /// <summary>
        /// Without a worker, cancellation is never pending and progress reports are dropped.
        /// </summary>
        public bool CancellationPending { get { return bgw != null && bgw.CancellationPending; } }
        public void ReportProgress(int percentProgress, object userState) {
            if (bgw == null) return;
            bgw.ReportProgress(percentProgress, userState);
        }

    }
}
