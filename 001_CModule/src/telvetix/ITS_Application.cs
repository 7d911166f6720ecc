/*
 * Extends IA_Application with read-only shortcut settings and a PCTOKEN string.
 */
namespace telvetix
{
    public interface ITS_Application : IA_Application
    {
        int shortcut_smartsync_clearafter { get; }
        bool shortcut_smartsync_logger { get; }
        bool shortcut_PersonalInfo_use { get; }
        string PCTOKEN { get; }
    }
}
