using System;
using System.Windows.Forms;
using System.Runtime.CompilerServices;

namespace telvetix
{
    /// <summary>
    /// Bit values 1 and 2 can be combined, so a work code can hook into both stages.
    /// </summary>
    [Flags]
    public enum WorkCodeHooks
    {
        OnPreValidation = 1,
        OnPreCalc = 2,
        // the names the VB library uses: the day's work-code functions run while the period is
        // prepared (TS_CalcPeriod.PreProccess), before its punches are paired and validated
        PreProcess = OnPreValidation,
        BeforeCalculateWholeDay = OnPreValidation
    }
}
