/*
 * Registry steps that can be undone, built on the shared Reg.Default helper. InstallReg records
 * whether the key existed and what the old value was, then sets the new value; on rollback it
 * either writes the old value back or deletes the key it created. UninstallReg takes a Reg
 * snapshot of the key before it deletes anything and restores that snapshot on rollback.
 * SaveDatabaseParms is a sequence of three InstallReg steps, so each value is rolled back on its
 * own.
 */
using System;
using ElviRa.Setup.Utility;

namespace ElviRa.Setup.Install
{
    /// <summary>Sets a registry value; a null value (or none given) removes it. The name and value may be worked out when the step runs.</summary>
    public class InstallReg : InstallStep
    {
        readonly string _key;
        /// <summary>
        /// Both are delegates, called when the step runs, so the name and value can depend on work
        /// done by earlier steps.
        /// </summary>
        readonly Func<string> _name, _value;
        bool _keyExisted;
        string _valueName;
        object _old;

        public InstallReg(string key, string valueName) : this(key, valueName, null) { }

        public InstallReg(string key, string valueName, string value) : this(key, () => valueName, () => value) { }

        public InstallReg(string key, Func<string> valueName, Func<string> value)
        {
            _key = key;
            _name = valueName;
            _value = value;
        }

        /// <summary>
        /// This calls the name delegate every time it is read, which includes the progress message
        /// Run shows just before Execute.
        /// </summary>
        public override string Description { get { return "Registry " + _key + " " + _name(); } }

        protected override void Execute()
        {
            // The key's existence is checked before SetValue so that Rollback can tell whether
            // SetValue created the key.
            _keyExisted = Reg.Default.KeyExists(_key);
            _valueName = _name();
            _old = Reg.Default.GetValue(_key, _valueName);
            Reg.Default.SetValue(_key, _valueName, _value());
        }

        protected override void Rollback()
        {
            // The name is still null if Execute stopped before reading it, or if the delegate
            // returned null; either way nothing is undone.
            if (_valueName == null)
                return;
            // An existing key gets its earlier value back, which was null if there was none. A key
            // this step created is deleted as a whole.
            if (_keyExisted)
                Reg.Default.SetValue(_key, _valueName, _old);
            else
                Reg.Default.DeleteKey(_key);
        }
    }

    /// <summary>Removes a registry key with everything under it, or one value of it.</summary>
    public class UninstallReg : InstallStep
    {
        readonly string _key, _valueName;
        Reg.Snapshot _saved;

        public UninstallReg(string key) : this(key, null) { }

        public UninstallReg(string key, string valueName)
        {
            _key = key;
            _valueName = valueName;
        }

        public override string Description { get { return "Remove registry " + _key + (_valueName == null ? "" : " " + _valueName); } }

        protected override void Execute()
        {
            // The snapshot is taken before anything is deleted. When Save gives null, no value is
            // cleared and Rollback has nothing to restore.
            _saved = Reg.Default.Save(_key);
            if (_valueName == null)
                Reg.Default.DeleteKey(_key);
            else if (_saved != null)
                Reg.Default.SetValue(_key, _valueName, null);
        }

        protected override void Rollback()
        {
            if (_saved != null)
                Reg.Default.Restore(_saved);
        }
    }

    /// <summary>Records where the instance's database is.</summary>
    public class SaveDatabaseParms : InstallSequence
    {
        public SaveDatabaseParms(string server, string db, string user, string instanceKey) : base("Save database parameters")
        {
            Add(new InstallReg(instanceKey, "DbServer", server));
            Add(new InstallReg(instanceKey, "DbName", db));
            Add(new InstallReg(instanceKey, "DbUser", user));
        }
    }
}
