/*
 * Attaches services to IStorable instances, at most one per type argument T, in a weak table so
 * the links hold no reference that keeps the storable alive. All four methods take one global
 * lock; lookups return default(T) when nothing is linked, and GetServices can return and detach
 * all of an object's services at once.
 */
using BelviRo.OmniStore;
using System.Runtime.CompilerServices;
namespace CyriLio.Util.Store
{
    public static class StoreServices
    {
        /// <summary>
        /// Keys are compared by object identity. Entries are keyed by typeof(T), so a service
        /// linked as an interface and again as its concrete type occupies two distinct slots.
        /// </summary>
        private static readonly ConditionalWeakTable<IStorable, Dictionary<Type, object>> _links = new ConditionalWeakTable<IStorable, Dictionary<Type, object>>();
        private static readonly object _lock = new object();
        public static T LinkService<T>(IStorable storable, T service)
        {
            lock (_lock)
            {
                if (storable == null)
                {
                    throw new ArgumentNullException(nameof(storable));
                }
                if (service == null)
                {
                    throw new ArgumentNullException(nameof(service));
                }
                Dictionary<Type, object> dictionary;
                if (!_links.TryGetValue(storable, out dictionary))
                {
                    dictionary = new Dictionary<Type, object>();
                    _links.Add(storable, dictionary);
                }
                // Linking a second service of the same T replaces the first.
                dictionary[typeof(T)] = service;
                return service;
            }
        }
        public static T GetService<T>(IStorable storable)
        {
            lock (_lock)
            {
                if (storable == null)
                {
                    throw new ArgumentNullException(nameof(storable));
                }
                Dictionary<Type, object> dictionary;
                object obj;
                if (_links.TryGetValue(storable, out dictionary) && dictionary.TryGetValue(typeof(T), out obj))
                {
                    return (T)obj;
                }
                return default(T);
            }
        }
        public static T GetOrLinkService<T>(IStorable storable, Func<T> serviceFactory)
        {
            lock (_lock)
            {
                if (storable == null)
                {
                    throw new ArgumentNullException(nameof(storable));
                }
                Dictionary<Type, object> dictionary;
                object obj;
                if (_links.TryGetValue(storable, out dictionary) && dictionary.TryGetValue(typeof(T), out obj))
                {
                    return (T)obj;
                }
                // The factory runs inside the lock, so concurrent callers for the same storable
                // get a single service. It runs only when no service of type T is linked, and if
                // it throws, nothing is stored.
                T t = serviceFactory();
                // TryGetValue leaves dictionary null when the storable has no entry yet; otherwise
                // the existing dictionary is reused.
                if (dictionary == null)
                {
                    dictionary = new Dictionary<Type, object>();
                    _links.Add(storable, dictionary);
                }
                dictionary[typeof(T)] = t;
                return t;
            }
        }
        public static IEnumerable<object> GetServices(IStorable storable, bool remove)
        {
            lock (_lock)
            {
                if (storable == null)
                {
                    throw new ArgumentNullException(nameof(storable));
                }
                Dictionary<Type, object> dictionary;
                if (!_links.TryGetValue(storable, out dictionary))
                {
                    return Array.Empty<object>();
                }
                // Removing drops the storable's whole dictionary, so later GetService calls return
                // default(T) until services are linked again.
                if (remove)
                {
                    _links.Remove(storable);
                }
                // Returns a copy of the value collection, taken while the lock is held, so it
                // can be enumerated after the lock is released.
                return new List<object>(dictionary.Values);
            }
        }
    }
}
