/*
 * Resolves one stable per-instance setting and schedules it to be written to the registry and to a
 * web.config appSettings entry. The value comes from the registry under the instance key, then
 * from the supplied default, then from 32 fresh cryptographic random bytes encoded as hex.
 * Subclasses supply only the value name used for both the registry value and the appSettings key.
 */
using System;
using System.Collections;
using System.Security.Cryptography;
using System.Text;
using ElviRa.Setup.Install;
using ElviRa.Setup.Utility;

namespace Setup.Actions
{
    public abstract class GenerateStableValueBase: InstallSequence
    {
        protected GenerateStableValueBase(String description, string instancekey, IDictionary webconfigfixups, String defaultKey = null) : base(description)
        {
            // An existing registry value takes precedence over defaultKey, so a rerun keeps
            // whatever value is already stored.
            string value = (string)Reg.Default.GetValue(instancekey, ValueName) ?? defaultKey;
            if (value == null)
            {
                byte[] buffer = new byte[32];
                using (RandomNumberGenerator generator = new RNGCryptoServiceProvider())
                    generator.GetBytes(buffer);
                // Hex encoding the 32-byte buffer gives a printable string to store in the
                // registry and in the config file.
                value = Hex.Encode(buffer);
            }
            // An empty string, whether stored or passed as defaultKey, adds no registry step and
            // no fixup at all.
            if (value == "")
                return;
            Add(new InstallReg(instancekey, ValueName, value));
            webconfigfixups.Add("//appSettings/add[@key='" + ValueName + @"']/@value", value);
        }

        protected abstract String ValueName { get; }
    }

    public class GenerateSigningKey: GenerateStableValueBase
    {
        public GenerateSigningKey(string instancekey, IDictionary webconfigfixups, String defaultKey = null) :base("Signing Key", instancekey, webconfigfixups,defaultKey)
        {}
        protected override string ValueName { get { return "ElviRa.Web.Authenticator.SigningKey"; } }
    }

    public class GenerateInstanceId : GenerateStableValueBase
    {
        public GenerateInstanceId(string instancekey, IDictionary webconfigfixups): base("Instance Id", instancekey, webconfigfixups, null)
        { }
        protected override string ValueName { get { return "ElviRa.Web.InstanceId"; } }
    }
}
