// Stand-in for the host's service locator (ElviRa.ServiceLocator): the host program registers its
// services here; 004 resolves them through Locator, IResolver and ElviRa.Utility.ILocatorFor<T>.
using System;
using System.Collections.Generic;
using ElviRa.ServiceLocator;

namespace ElviRa.ServiceLocator
{
    public interface IResolver
    {
        T Resolve<T>();
    }

    /// <summary>
    /// Factories registered by type, or by type and key. A concrete type with no registration is
    /// created through its parameterless constructor.
    /// </summary>
    public static class Locator
    {
        private static readonly Dictionary<Tuple<Type, string>, Func<object>> _factories = new Dictionary<Tuple<Type, string>, Func<object>>();

        public static void Register<T>(Func<T> factory) { Register(typeof(T), null, () => factory()); }

        public static void Register<T>(string key, Func<T> factory) { Register(typeof(T), key, () => factory()); }

        private static void Register(Type type, string key, Func<object> factory)
        {
            lock (_factories)
                _factories[Tuple.Create(type, key)] = factory;
        }

        public static T Resolve<T>() { return Resolve<T>(typeof(T)); }

        public static T Resolve<T>(string key)
        {
            var factory = Find(typeof(T), key);
            if (factory == null)
                throw new InvalidOperationException("Nothing is registered for " + typeof(T).FullName + " under key '" + key + "'");
            return (T)factory();
        }

        /// <summary>
        /// An instance of the given type, which must be a T.
        /// </summary>
        public static T Resolve<T>(Type type)
        {
            var factory = Find(type, null);
            if (factory != null)
                return (T)factory();
            if (type.IsAbstract || type.IsInterface)
                throw new InvalidOperationException("Nothing is registered for " + type.FullName);
            return (T)Activator.CreateInstance(type);
        }

        private static Func<object> Find(Type type, string key)
        {
            Func<object> factory;
            lock (_factories)
                return _factories.TryGetValue(Tuple.Create(type, key), out factory) ? factory : null;
        }
    }

    /// <summary>
    /// The IResolver the host hands to 004's classes.
    /// </summary>
    public class Resolver : IResolver
    {
        public T Resolve<T>() { return Locator.Resolve<T>(); }
    }
}

namespace ElviRa.Utility
{
    public interface ILocatorFor<T>
    {
        T Resolve();
    }

    /// <summary>
    /// The ILocatorFor the host hands to 004's classes: resolves T from the Locator on each call.
    /// </summary>
    public class LocatorFor<T> : ILocatorFor<T>
    {
        public T Resolve() { return Locator.Resolve<T>(); }
    }
}
