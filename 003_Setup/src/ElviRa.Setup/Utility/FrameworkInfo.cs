namespace System.Runtime.Framework
{
    /// <summary>The .NET Framework a web application runs on, named as IIS names it ("v4.0").</summary>
    public class FrameworkInfo
    {
        public FrameworkInfo(Version version) { Version = version; }

        public static FrameworkInfo Installed { get { return new FrameworkInfo(Environment.Version); } }

        public Version Version { get; private set; }

        public string Name { get { return "v" + Version.ToString(2); } }
    }
}
