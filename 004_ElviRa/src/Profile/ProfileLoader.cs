/*
 * Base for sources that feed path/value pairs to a callback through Load.
 */
namespace ElviRa.Profile
{
    public abstract class ProfileLoader
    {
        public delegate void LoadValueDelegate(ProfilePath path, string value);

        public abstract void Load(LoadValueDelegate loadValue);
    }
}
