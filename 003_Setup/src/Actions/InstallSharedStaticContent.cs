/*
 * Sets up shared static content for one instance. When no shared location is given, it writes null
 * to the three SharedStatic registry values. Otherwise it configures the location and then copies
 * the content under a virtual path that includes the new application version.
 */
using System.Collections;
using System.Runtime.Framework;
using ElviRa.Setup;
using ElviRa.Setup.Install;
using ElviRa.Setup.Utility.IIS;


namespace Setup.Actions
{
    public class InstallSharedStaticContent : InstallSequence
    {
        public InstallSharedStaticContent(string sourceDirectory, string webDirectory, WebSite website, string webapp, string instancekey, string sharedStatic, FrameworkInfo installedFramework, IDictionary webconfigfixups, bool rootDeployment) : base("Shared Static Content")
        {
            if (string.IsNullOrEmpty(sharedStatic))
            {
                Add(new InstallReg(instancekey, "SharedStatic", null));
                Add(new InstallReg(instancekey, "SharedStaticDir", null));
                Add(new InstallReg(instancekey, "SharedStaticVDir", null));
            }
            else
            {
                // For example, a sharedStatic of "/shared" becomes "/shared/<new version>", so
                // each version gets its own folder.
                string virtualPath = sharedStatic + "/" + GlobalSetupBase.NewAppVersion;
                Add(new ConfigureSharedStatic(instancekey, sharedStatic, virtualPath, webDirectory, webconfigfixups));
                Add(new CopySharedStaticContent(sourceDirectory, sharedStatic, webDirectory, website, webapp, virtualPath, installedFramework, rootDeployment));
            }
        }
    }
}
