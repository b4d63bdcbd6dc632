namespace ElviRa.Profile
{
    /// <summary>
    /// One node of a profile tree: a string value at a path, with its parent and children by path.
    /// </summary>
    public interface IProfile
    {
        string Path { get; }
        string Name { get; }
        string Value { get; set; }
        IProfile Parent { get; }
        IProfile this[string childpath] { get; }
    }

    public interface IProfileStore
    {
        string GetValue(ProfilePath path);
        void SetValue(ProfilePath path, string value);
    }

    public interface IProfileKeyProvider
    {
        string ProfileKey { get; }
        bool HasSignificance { get; }
    }
}
