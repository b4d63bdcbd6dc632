/*
 * Profile store that reads from the primary store and falls back to the alternate store when the
 * primary returns null; writes go to the primary only. RootProfile exposes this combined store as
 * a profile tree.
 */
namespace ElviRa.Profile
{
    public class LayeredProfileStore : IProfileStore
    {
        private readonly IProfileStore _primaryStore;
        private readonly IProfileStore _alternateStore;

        public LayeredProfileStore(IProfileStore primaryStore, IProfileStore alternateStore)
        {
            _primaryStore = primaryStore;
            _alternateStore = alternateStore;
        }

        string IProfileStore.GetValue(ProfilePath path)
        {
            return _primaryStore.GetValue(path) ?? _alternateStore.GetValue(path);
        }

        void IProfileStore.SetValue(ProfilePath path, string value)
        {
            _primaryStore.SetValue(path, value);
        }

        public IProfile RootProfile
        {
            get { return new ProfileNode(this, ProfilePath.RootPath); }
        }
    }
}
