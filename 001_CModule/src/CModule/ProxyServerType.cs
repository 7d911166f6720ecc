/*
 * Proxy mode and credential choices. Each capitalised name is an alias with the same value as a
 * lowercase one.
 */
namespace CModule
{
    public enum ts_proxy_mode
    {
        off = 0,
        ie,
        manual,
        Off = off,
        IPS = ie,
        Manual = manual
    }

    public enum ts_proxy_credentials
    {
        off = 0,
        load_default,
        manual,
        Off = off,
        DefCred = load_default,
        Specific = manual
    }
}
