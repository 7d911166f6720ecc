namespace ToolKit.Controls
{
    /// <summary>
    /// How a time box shows and steps a TimeSpan: TotalMinutes shows it as its total minutes.
    /// </summary>
    public enum TimeUpDownMode
    {
        TotalMinutes = 0
    }
}
