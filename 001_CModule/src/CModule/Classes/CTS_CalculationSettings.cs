namespace CModule.Classes
{
    /// <summary>
    /// Calculation options of a user or department (ITS_Rules.CalculationOptions). The VB library's
    /// users carry their own settings type in its place.
    /// </summary>
    public class CTS_CalculationSettings
    {
    }
}
