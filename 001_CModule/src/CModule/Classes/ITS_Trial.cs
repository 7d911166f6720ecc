using CModule.Interfaces;
using Devart.Data.MySql;
using System.Collections.Concurrent;
using ToolKit;

namespace CModule.Classes
{
    /// <summary>
    /// Interface for CTS_Leave and CTS_Overtime
    /// </summary>
    public interface ITS_Trial
    {
        /// <summary>
        /// Implementers must expose these members under these exact names.
        /// </summary>
        int trial_lenght { get; set; }
        bool trial_showpopup { get; set; }
        void Trial_OpenSite();
    }
}
