namespace ToolKit.Controls
{
    /// <summary>
    /// How a time editor shows and stores its value. TotalMinutes: a time span edited and kept as
    /// its whole number of minutes (90 is 01:30).
    /// </summary>
    public enum TimeUpDownMode
    {
        TotalMinutes = 0
    }
}
