/*
 * Registers every managed DLL in a folder in the GAC and precompiles the assemblies with NGEN,
 * recording each step under the version key. It keeps the GAC and NGEN records in separate subkeys
 * so the uninstall sequence can undo exactly what was recorded. On install, each part is skipped
 * when its subkey already exists, so a rerun does not repeat it. On uninstall, the NGEN entries
 * are removed first and then the GAC entries, each followed by deletion of its subkey, and the
 * whole sequence runs only when the version key has no values of its own.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using ElviRa.Setup;
using ElviRa.Setup.Install;
using ElviRa.Setup.Utility;

namespace Setup.Actions
{
    public class InstallGacNgen : InstallSequence
    {
        private readonly string _versionKey;

        public InstallGacNgen(string versionKey, string assembliesFolder, string sampleConfig)
        {
            _versionKey = versionKey;
            var assemblies = GetManagedAssemblies(assembliesFolder);

            // When the GAC subkey exists, no assemblies are added to the GAC and none are recorded
            // again.
            if (!Reg.Default.KeyExists(GacKey))
            {
                foreach (var assembly in assemblies)
                {
                    Add(new InstallGac(assembly.FileName, assembly.FullName, Reference));
                    // Each value name is an assembly full name, and its data is the reference,
                    // which UninstallGacNgen later reads back.
                    Add(new InstallReg(GacKey, assembly.FullName, Reference));
                }
            }

            if (!Reg.Default.KeyExists(NgenKey))
            {
                // The same CreateNgenRoot instance is passed to every later NGEN step so they act
                // on the root it creates.
                var createNgenRootStep = new CreateNgenRoot(GlobalSetupBase.NewAppVersion, assemblies.Select(asm => asm.FullName), sampleConfig);
                Add(createNgenRootStep);
                Add(new InstallNgen(createNgenRootStep));
                Add(new InstallNgen(createNgenRootStep,64));                
                // StrongName and FileName are passed as lambdas, so they are read when the
                // registry step uses them, after the root step is constructed.
                Add(new InstallReg(NgenKey, () => createNgenRootStep.StrongName, () => createNgenRootStep.FileName));
            }
        }

        private static List<ManagedAssembly> GetManagedAssemblies(string assembliesFolder)
        {
            // Files that throw BadImageFormatException become null and are dropped here, so only
            // loadable managed assemblies reach the GAC and NGEN steps.
            return Directory.EnumerateFiles(assembliesFolder, "*.dll")
                .Select(ManagedAssembly.GetManagedAssemblySafe)
                .Where(assembly => assembly != null)
                .ToList();
        }

        public override string Description { get { return "Install GAC/NGEN"; } }
        protected string GacKey { get { return _versionKey + @"\GAC"; } }
        protected string NgenKey { get { return _versionKey + @"\NGEN"; } }
        /// <summary>
        /// Appends the new application version, so each version gets its own GAC reference.
        /// </summary>
        protected string Reference { get { return "ElviRa-Core-" + GlobalSetupBase.NewAppVersion; } }
    }

    public class UninstallGacNgen : UninstallSequence
    {
        private readonly string _versionKey;

        public UninstallGacNgen(string versionKey)
        {
            _versionKey = versionKey;
            // The sequence runs only when the version key exists and holds no values directly.
            Condition = () => Reg.Default.KeyExists(_versionKey) && Reg.Default.ValueCount(_versionKey) == 0;

            foreach (var valueName in Reg.Default.GetValueNames(NgenKey))
            {
                Add(new UninstallNgen(valueName));
                Add(new UninstallNgen(valueName, 64));
            }
            Add(new UninstallReg(NgenKey));

            foreach (var valueName in Reg.Default.GetValueNames(GacKey))
            {
                var fileName = valueName;
                // The value names are the assembly full names written during install, and each
                // value holds the GAC reference used to remove them.
                var reference = (string)Reg.Default.GetValue(GacKey, valueName);
                Add(new UninstallGac(fileName, reference));
            }
            Add(new UninstallReg(GacKey));
        }

        protected string GacKey { get { return _versionKey + @"\GAC"; } }

        protected string NgenKey { get { return _versionKey + @"\NGEN"; } }

        public override string Description
        {
            get { return "Uninstall GAC/NGEN"; }
        }
    }

    class ManagedAssembly
    {
        public string FileName { get; private set; }
        public string FullName { get; private set; }

        public ManagedAssembly(string fileName)
        {
            FileName = fileName;
            FullName = DotNet.GetAssemblyFullName(fileName);
        }

        /// <summary>
        /// Only BadImageFormatException maps to null; any other failure reading the file propagates
        /// to the caller.
        /// </summary>
        public static ManagedAssembly GetManagedAssemblySafe(string fileName)
        {
            try
            {
                return new ManagedAssembly(fileName);
            }
            catch (BadImageFormatException)
            {
                return null;
            }
        }
    }
}
