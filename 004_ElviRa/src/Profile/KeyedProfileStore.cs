/*
 * Profile store that places every path under a top-level key in a backing store, so reading or
 * writing /a/b goes to /key/a/b.
 */
namespace ElviRa.Profile
{
    public class KeyedProfileStore : IProfileStore
    {
        private readonly string _key;
        private readonly IProfileStore _backingStore;

        public KeyedProfileStore(string key, IProfileStore backingStore)
        {
            _key = key;
            _backingStore = backingStore;
        }

        public string GetValue(ProfilePath path)
        {
            return _backingStore.GetValue(Translate(path));
        }

        public void SetValue(ProfilePath path, string value)
        {
            _backingStore.SetValue(Translate(path), value);
        }

        private ProfilePath Translate(ProfilePath path)
        {
            var stack = new System.Collections.Generic.Stack<string>();
            // Walking up from the leaf pushes the names so the root-most name ends on top, and the
            // key is pushed above it. ToArray then yields the key first, followed by the names
            // from root to leaf.
            for (; path.IsRoot == false; path = path.Parent)
                stack.Push(path.Name);
            stack.Push(_key);
            return ProfilePath.GetAbsolute(stack.ToArray());
        }
    }
}
