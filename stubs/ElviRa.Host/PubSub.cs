// Stand-in for the PubSub package (not served by the registry): one in-process hub. Subscribe adds
// a handler for a message type; Publish hands a message to every handler whose type it is.
using System;
using System.Collections.Generic;

namespace PubSub
{
    public static class PubSubExtensions
    {
        private static readonly List<Delegate> _handlers = new List<Delegate>();

        public static void Subscribe<T>(this object subscriber, Action<T> handler)
        {
            lock (_handlers)
                _handlers.Add(handler);
        }

        public static void Publish<T>(this object publisher, T message)
        {
            Delegate[] handlers;
            lock (_handlers)
                handlers = _handlers.ToArray();
            foreach (var handler in handlers)
            {
                var action = handler as Action<T>;
                if (action != null)
                    action(message);
            }
        }
    }
}
