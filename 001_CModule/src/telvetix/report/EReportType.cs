/*
 * Numbers the report kinds, from lists and personal reports to summaries.
 */
using System.Collections.Generic;

namespace telvetix.report
{
    public enum EReportType
    {
        Undefined = 0,
        List = 1,
        Personal = 2,
        Personal_DayNight = 3,
        Summary = 4,
        ApriPorta = 5
    }

}
