/*
 * In-memory profile store that remembers, for each path it overwrites or clears, the value the
 * path had before the first such change. Baseline loads add values with Hashtable.Add, while Load
 * and SetValue overwrite and record the original. Clearing a path therefore restores its original
 * value, or removes the path when it had none. Each SetValue raises ValueChanged after the update.
 */
using System;
using System.Collections;

namespace ElviRa.Profile
{
    public class SystemProfileStore : LoadableProfileStore, IProfileStore
    {
        private readonly Hashtable _originalValues = new Hashtable();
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
                    OverwriteValue(path, value);
            }
            else
            {
                lock (_data)
                    ClearValue(path);
            }
            
            OnValueChanged(path, value);
        }

        private void AddValue(ProfilePath path, string s)
        {
            // Hashtable.Add throws on a duplicate path, so a baseline may supply each path only
            // once.
            _data.Add(path, s);
        }

        private void OverwriteValue(ProfilePath path, string value)
        {
            LatchOriginalValue(path);
            _data[path] = String.Intern(value);
        }
        
        private void ClearValue(ProfilePath path)
        {
            LatchOriginalValue(path);
            // A cleared path falls back to the value it had before its first change.
            object original = _originalValues[path];
            if (original != null)
            {
                _data[path] = original;
            }
            else
            {
                _data.Remove(path);
            }
        }
        
        private void LatchOriginalValue(ProfilePath path)
        {
            // Only the first change is recorded; a null entry means the path had no value then.
            if (_originalValues.ContainsKey(path) == false)
                _originalValues.Add( path, _data[path] );
        }

        public void LoadBaseline(ProfileLoader loader)
        {
            loader.Load(AddValue);
        }

        public override void Load(ProfileLoader loader)
        {
            loader.Load(OverwriteValue);
        }
    }
}
