/*
 * Declares a generic delegate that receives an EventListEventArgs<T>.
 */
using CModule.Devices;
using CModule.Classes;
using CModule.Classes.Presence;

namespace telvetix
{
    public delegate void EventListHandler<T>(EventListEventArgs<T> e);
    
}
