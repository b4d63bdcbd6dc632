/*
 * Contract that maps a string value to its resolved form.
 */
namespace ElviRa.Localization {
    public interface ILocalizerResolver {
        string Resolve(string value);
    }
}
