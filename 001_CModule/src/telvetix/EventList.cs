/*
 * Wraps a List<T>, raising AddEvent after each Add and RemoveEvent only after Remove actually
 * takes an item out, so handlers see the list already changed.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace telvetix
{
    /// <summary>
    /// A list that raises AddEvent and RemoveEvent for each item added or removed.
    /// </summary>
    public class EventList<T> : IEnumerable<T>
    {
        private readonly List<T> items = new List<T>();

        public event EventListHandler<T> AddEvent;
        public event EventListHandler<T> RemoveEvent;

        public void Add(T item)
        {
            items.Add(item);
            AddEvent?.Invoke(new EventListEventArgs<T>(item));
        }

        public bool Remove(T item)
        {
            bool removed = items.Remove(item);
            // An item not in the list returns false and raises nothing; with duplicates only the
            // first equal copy goes.
            if (removed)
                RemoveEvent?.Invoke(new EventListEventArgs<T>(item));
            return removed;
        }

        /// <summary>
        /// Removes every item, raising RemoveEvent for each.
        /// </summary>
        public void Clear()
        {
            // The ToArray snapshot lets Remove change items during the loop without breaking
            // enumeration; each duplicate raises its own event.
            foreach (T item in items.ToArray())
                Remove(item);
        }

        public IEnumerator<T> GetEnumerator() => items.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => items.GetEnumerator();
    }

    public class EventListEventArgs<T> : EventArgs
    {
        public T Item;

        public EventListEventArgs(T item)
        {
            Item = item;
        }
    }
}
