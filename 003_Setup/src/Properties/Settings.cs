namespace Setup.Properties
{
    /// <summary>The program's settings class; Setup keeps no user settings.</summary>
    internal sealed class Settings : System.Configuration.ApplicationSettingsBase
    {
        public static Settings Default { get; } = (Settings)Synchronized(new Settings());
    }
}
