/*
 * Declares user-save outcomes and the application contract: code, sub-app, argument lookup, debug
 * and demo flags, proxy, heartbeat, icon, day/night setting and lifecycle status.
 */
namespace telvetix
{
    public enum UserSaveResult
    {
        undefined = 0,
        success_created = 1,
        success_edited = 2,
        creation_failed_alredy_exist = 3,
        generic_error = 4,
        invalid_user_number = 5
    }

    public interface IA_Application
    {
        string cod { get; }
        string sub_app { get; }
        /// <summary>
        /// Returns object, so callers cast the result.
        /// </summary>
        object GetArg(string arg, bool returnBool = false);
        bool Debug_Verbose { get; }
        bool Debug { get; }
        bool Demo { get; }
        string UserDomain { get; }
        CModule.ts_proxy ProxyConf { get; set; }
        CModule.HeartBeat beat { get; set; }
        System.Drawing.Icon Icon { get; }
        TS_DayNight DayNight { get; set; }
        EApplicationStatus Status { get; set; }
        
    }
}
