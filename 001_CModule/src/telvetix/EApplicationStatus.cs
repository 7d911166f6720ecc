/*
 * Application lifecycle states, with uppercase aliases for the first two.
 */
namespace telvetix
{
    public enum EApplicationStatus
    {
        uninitialized = 0, initializing = 1, in_queue = 2, running = 3, closing = 4,
        NOT_STARTED = uninitialized, IN_INITIALIZATION = initializing
    }
}
