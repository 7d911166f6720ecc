using System;
using System.Collections.Concurrent;
using System.Windows.Forms;
using CModule.Classes.Presence;
using Microsoft.VisualBasic;
using ToolKit;

namespace CModule.Devices
{
    public enum DeviceMessageContent
    {
        text = 1,
        data = 2
    }
    public enum DeviceStatusReport
    {
        /// <summary>
        /// Members without explicit values are numbered in order from 0. Inserting one in the
        /// middle shifts every later value.
        /// </summary>
        Undefinded = 0,
        Connecting,// --> attemping on connection
        Connected,
        Disconnecting,
        Disconnected,
        Canceling, // -->During an action attempt to cancel it
        Canceled,
        Completing, // --> To say that is about to complete the task
        Completed,
        NotFound,
        ConnFailed, // -->Connection to the device failed (IP, Wireless or similar)
        Error, // -->When an error happens

        WriteRecordsStart,
        WriteRecordsStep,
        GetRecordsStart,
        GetRecordsStep,

        GetUsersStart,
        GetUsersStep,
        GetUsersError,

        SetUsersStart,
        SetUsersStep,
        SetUsersBio,
        SetUsersUpdate,

        DelUsersStart,
        DelUsersStep,
        DelUsersUpdate,

        SendRecordsCount, // --> Device reports total records found
        SendUsersCount,
        DeviceOccupied,
        Waiting,
        BgThreadEnded, // --> the background connection loop ended its work
        ManualDisconnect, // --> the background connection loop was quit on request
        Resetting, // --> the device is being reset
        BgConnRuncompleted, // --> disconnection after the background connection worker completed

        Errore = Error,

        // no event
        none = Undefinded,
        NothingToReport = Undefinded,
        Unknown = Undefinded,
    }

    /// <summary>
    /// Values are single bits that can be combined. Upload with BackgroundDownload gives 9, and the
    /// short base type allows only 16 bits.
    /// </summary>
    [Flags]
    public enum ESyncAction : short
    {
        None = 0,
        Upload = 1,
        Download = 2,
        BackgroundUpload = 4,
        BackgroundDownload = 8
    }

    /// <summary>
    /// States combine as bits. On, active and running together give 7.
    /// </summary>
    [Flags]
    public enum ESmartSyncState
    {
        none = 0,
        on = 1,
        active = 2,
        running = 4
    }
}
