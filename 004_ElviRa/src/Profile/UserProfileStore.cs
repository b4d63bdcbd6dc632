/*
 * Defines the loadable store base, which raises ValueChanged with the changed path and new value,
 * and an in-memory user store built on it. The user store keeps interned strings in a hashtable
 * keyed by path. Setting null removes the entry, and both Load and SetValue write through
 * LoadValue, overwriting existing values. SetValue holds a lock on the table only for the write
 * and raises ValueChanged after releasing it.
 */
using System;
using System.Collections;

namespace ElviRa.Profile
{
    public abstract class LoadableProfileStore
    {
        public abstract void Load(ProfileLoader loader);

        public event EventHandler<ValueChangedEventArgs> ValueChanged;

        protected virtual void OnValueChanged(ProfilePath path, string value)
        {
            // The handler is copied to a local first, so a subscriber removed on another thread
            // between the check and the call cannot cause a null invocation.
            EventHandler<ValueChangedEventArgs> ev = ValueChanged;
            if (ev != null)
            {
                ev(this, new ValueChangedEventArgs(path, value));
            }
        }

        public class ValueChangedEventArgs : EventArgs
        {
            public readonly ProfilePath Path;
            public readonly string Value;
            public ValueChangedEventArgs(ProfilePath path, string value)
            {
                Path = path;
                Value = value;
            }
        }
    }

    public class UserProfileStore : LoadableProfileStore, IProfileStore
    {
        private readonly Hashtable _data = new Hashtable();
        
        public IProfile RootProfile
        {
            get { return new ProfileNode(this, ProfilePath.RootPath); }
        }

        string IProfileStore.GetValue(ProfilePath path)
        {
            return (string) _data[path];
        }

        void IProfileStore.SetValue(ProfilePath path, string value)
        {
            if (value != null)
            {
                lock (_data)
                    LoadValue(path, value);
            }
            else
            {
                lock (_data)
                    ClearValue(path);
            }
            
            OnValueChanged(path, value);
        }
        
        private void LoadValue(ProfilePath path, string value)
        {
            _data[path] = String.Intern(value);
        }

        private void ClearValue(ProfilePath path)
        {
            _data.Remove(path);
        }

        public override void Load(ProfileLoader loader)
        {
            // Loaded values are written without taking the lock and raise no ValueChanged events.
            loader.Load(LoadValue);
        }
    }
}
