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
        OnPreCalc = 2
    }
}
