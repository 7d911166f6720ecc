namespace CModule
{
    public enum ts_proxy_mode
    {
        /// <summary>
        /// Off is 0, so an unset value means no proxy.
        /// </summary>
        off = 0,
        ie,
        manual
    }

    public enum ts_proxy_credentials
    {
        off = 0,
        load_default,
        manual
    }
}
