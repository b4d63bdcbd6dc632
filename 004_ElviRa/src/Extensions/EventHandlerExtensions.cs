/*
 * Raises an EventHandler<TArgs> one subscriber at a time: GetHandlers yields its invocation list,
 * or nothing for a null delegate, and SafelyInvoke runs each handler, adding any exception to the
 * caller's list so later handlers still run.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElviRa.Extensions
{
    public static class EventHandlerExtensions
    {
        static readonly IEnumerable<Delegate> Empty = new Delegate[] { };

        public static IEnumerable<EventHandler<TArgs>> GetHandlers<TArgs>(this EventHandler<TArgs> md) where TArgs : EventArgs {
            return (md != null ? md.GetInvocationList() : Empty).Cast<EventHandler<TArgs>>();
        }

        public static void SafelyInvoke<TArgs>(this EventHandler<TArgs> md, object sender, TArgs args, IList<Exception> caught) where TArgs : EventArgs {
            foreach (var handler in md.GetHandlers()) {
                try {
                    handler(sender, args);
                }
                catch (Exception onPurpose) {
                    caught.Add(onPurpose);
                }
            }
        }
    }
}
