/*
 * Wraps a registry root, HKEY_LOCAL_MACHINE for Default, so callers name keys by path. Most reads
 * give null, zero or an empty list for a missing key instead of failing. Each call opens its key
 * anew and disposes it before returning. Save copies a key tree into nested Snapshot objects, and
 * Restore writes such a tree back through SetValue, each key before its subkeys.
 */
using System.Collections.Generic;
using System.Linq;
using Microsoft.Win32;

namespace ElviRa.Setup.Utility
{
    /// <summary>
    /// Registry access under HKEY_LOCAL_MACHINE; key names are paths below it. Under Mono the registry
    /// is kept in files (the folder MONO_REGISTRY_PATH names, by default /etc/mono/registry).
    /// </summary>
    public class Reg
    {
        public static readonly Reg Default = new Reg(Registry.LocalMachine);

        readonly RegistryKey _root;

        public Reg(RegistryKey root) { _root = root; }

        public object GetValue(string key, string name)
        {
            using (RegistryKey k = _root.OpenSubKey(key))
                return k == null ? null : k.GetValue(name);
        }

        public bool KeyExists(string key)
        {
            using (RegistryKey k = _root.OpenSubKey(key))
                return k != null;
        }

        public int ValueCount(string key)
        {
            using (RegistryKey k = _root.OpenSubKey(key))
                return k == null ? 0 : k.ValueCount;
        }

        /// <summary>Empty for a missing key.</summary>
        public IEnumerable<string> GetValueNames(string key)
        {
            // The array is complete before the key is disposed, so callers can enumerate it after
            // the key is closed.
            using (RegistryKey k = _root.OpenSubKey(key))
                return k == null ? new string[0] : k.GetValueNames();
        }

        public IEnumerable<string> GetSubKeyNames(string key)
        {
            using (RegistryKey k = _root.OpenSubKey(key))
                return k == null ? new string[0] : k.GetSubKeyNames();
        }

        /// <summary>Sets a value, or deletes it when value is null; the key is created as needed.</summary>
        public void SetValue(string key, string name, object value)
        {
            // CreateSubKey opens the key for writing and creates it, with any missing parents, if
            // it is absent.
            using (RegistryKey k = _root.CreateSubKey(key))
            {
                // DeleteValue throws for a name that is not there, so the name is checked first; a
                // null value for an absent name does nothing.
                if (value != null)
                    k.SetValue(name, value);
                else if (k.GetValueNames().Contains(name))
                    k.DeleteValue(name);
            }
        }

        public void DeleteKey(string key)
        {
            // DeleteSubKeyTree throws for a missing key, so a missing key is skipped.
            if (KeyExists(key))
                _root.DeleteSubKeyTree(key);
        }

        /// <summary>A copy of a key with its values and subkeys, for Restore.</summary>
        public Snapshot Save(string key)
        {
            // Recurses into each subkey, joining paths with a backslash: "Root" with subkey "Sub"
            // gives "Root\Sub". ToDictionary and ToList run before the key is disposed. A missing
            // key gives null.
            using (RegistryKey k = _root.OpenSubKey(key))
                return k == null ? null : new Snapshot(key, k.GetValueNames().ToDictionary(n => n, n => k.GetValue(n)),
                    k.GetSubKeyNames().Select(s => Save(key + @"\" + s)).ToList());
        }

        public void Restore(Snapshot snapshot)
        {
            // Creates the key on its own, so a key without values still comes back.
            using (_root.CreateSubKey(snapshot.Key)) { }
            foreach (var value in snapshot.Values)
                SetValue(snapshot.Key, value.Key, value.Value);
            // Subkeys follow the key's values; each recursive call creates its own key.
            foreach (Snapshot sub in snapshot.SubKeys)
                Restore(sub);
        }

        /// <summary>
        /// Holds a key path, its values by name and its child snapshots; Save builds it and Restore
        /// reads it.
        /// </summary>
        public class Snapshot
        {
            internal Snapshot(string key, Dictionary<string, object> values, List<Snapshot> subKeys)
            {
                Key = key;
                Values = values;
                SubKeys = subKeys;
            }

            internal string Key { get; private set; }
            internal Dictionary<string, object> Values { get; private set; }
            internal List<Snapshot> SubKeys { get; private set; }
        }
    }
}
