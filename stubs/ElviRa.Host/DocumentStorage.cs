// Stand-in for the host's document store (ElviRa.DocumentStorage): global documents kept as JSON
// text in memory by realm and key, and host configuration data from appSettings or set values.
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using Newtonsoft.Json;

namespace ElviRa.DocumentStorage
{
    public interface IConfigRepository
    {
        IEnumerable<KeyValuePair<string, T>> RetrieveGlobal<T>(string realm);
        T RetrieveGlobal<T>(string realm, string key);
        void StoreGlobal<T>(string realm, string key, T document);
    }

    public interface IProvideConfigurationData
    {
        string GetString(string key, string defaultValue);
        bool GetBool(string key, bool defaultValue);
    }

    /// <summary>
    /// Each document is stored as JSON, so a read gives a new copy of what was stored; entries of a
    /// realm come back in the order they were first stored.
    /// </summary>
    public class ConfigRepository : IConfigRepository
    {
        private readonly Dictionary<string, List<KeyValuePair<string, string>>> _realms = new Dictionary<string, List<KeyValuePair<string, string>>>();

        public IEnumerable<KeyValuePair<string, T>> RetrieveGlobal<T>(string realm)
        {
            return Realm(realm).Select(e => new KeyValuePair<string, T>(e.Key, JsonConvert.DeserializeObject<T>(e.Value))).ToList();
        }

        public T RetrieveGlobal<T>(string realm, string key)
        {
            var entry = Realm(realm).FirstOrDefault(e => e.Key == key);
            return entry.Value == null ? default(T) : JsonConvert.DeserializeObject<T>(entry.Value);
        }

        public void StoreGlobal<T>(string realm, string key, T document)
        {
            var entries = Realm(realm);
            var json = JsonConvert.SerializeObject(document);
            int at = entries.FindIndex(e => e.Key == key);
            if (at < 0)
                entries.Add(new KeyValuePair<string, string>(key, json));
            else
                entries[at] = new KeyValuePair<string, string>(key, json);
        }

        private List<KeyValuePair<string, string>> Realm(string realm)
        {
            List<KeyValuePair<string, string>> entries;
            if (!_realms.TryGetValue(realm, out entries))
                _realms.Add(realm, entries = new List<KeyValuePair<string, string>>());
            return entries;
        }
    }

    /// <summary>
    /// Values set on the instance win over appSettings; a key in neither reads as the default.
    /// </summary>
    public class ConfigurationData : IProvideConfigurationData
    {
        private readonly Dictionary<string, string> _values = new Dictionary<string, string>();

        public void Set(string key, string value) { _values[key] = value; }

        public string GetString(string key, string defaultValue)
        {
            string value;
            return _values.TryGetValue(key, out value) ? value : ConfigurationManager.AppSettings[key] ?? defaultValue;
        }

        public bool GetBool(string key, bool defaultValue)
        {
            string value = GetString(key, null);
            return value == null ? defaultValue : bool.Parse(value);
        }
    }
}
