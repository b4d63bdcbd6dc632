/*
 * Null-object profile: it has the root path "/", an empty name, and no value or parent. Writes and
 * Delete do nothing, and every child lookup returns the same instance.
 */
namespace ElviRa.Profile
{
    public class EmptyProfile : IProfile
    {
        public string Path
        {
            get { return "/"; }
        }

        public string Name
        {
            get { return string.Empty; }
        }

        public string Value
        {
            get { return null; }
            set { }
        }

        public IProfile Parent
        {
            get { return null; }
        }

        public IProfile this[string childpath]
        {
            get { return this; }
        }

        public void Delete()
        {
        }
    }
}
