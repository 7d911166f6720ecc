namespace ToolKit
{
    /// <summary>
    /// QR door controller models, numbered as their device types (ts_devices QVisio and QVisioPro).
    /// </summary>
    public enum devType
    {
        R4 = 13,
        R5 = 14
    }
}
