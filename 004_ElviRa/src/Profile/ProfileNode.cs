/*
 * Profile that stands for a single path in a store. Its value is read and written through the
 * store, and its parent and children are new nodes on the same store.
 */
namespace ElviRa.Profile
{
    public class ProfileNode : IProfile
    {
        private readonly IProfileStore _store;
        private readonly ProfilePath _path;

        public ProfileNode(IProfileStore store, ProfilePath path)
        {
            _store = store;
            _path = path;
        }

        string IProfile.Path
        {
            get { return _path.ToString(); }
        }

        string IProfile.Name
        {
            get { return _path.Name; }
        }

        string IProfile.Value
        {
            get { return _store.GetValue(_path); }
            set { _store.SetValue(_path, value); }
        }

        IProfile IProfile.Parent
        {
            // The root path has no parent profile.
            get { return _path.IsRoot ? null : new ProfileNode(_store, _path.Parent); }
        }

        IProfile IProfile.this[string childpath]
        {
            // An empty child path returns this node. A path starting with "/" is resolved from the
            // root; other paths are resolved relative to this node.
            get { return childpath.Length == 0 ? this : new ProfileNode(_store, _path.ResolvePath(childpath)); }
        }
    }
}
