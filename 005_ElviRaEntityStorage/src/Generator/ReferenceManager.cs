/*
 * Keeps one process-wide list of assembly file paths for compiling generated code, seeded from
 * this assembly and the assemblies it references. It also answers assembly resolution with
 * assemblies recorded by LoadReferences. AddReference with an Assembly walks that assembly's
 * references recursively and skips paths already listed, which also stops cycles.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

namespace ElviRa.EntityStorage.Generator {
	public static class ReferenceManager {
		private static readonly IDictionary<string, Assembly> _loadedAssemblies = new Dictionary<string, Assembly>();

		private static readonly List<string> _references = new List<string>();
		public static IEnumerable<string> References { get { return _references; } }

		static ReferenceManager() {
			foreach(var name in Assembly.GetExecutingAssembly().GetReferencedAssemblies())
				AddReference(name);

			AddReference(Assembly.GetExecutingAssembly());

			AppDomain.CurrentDomain.AssemblyResolve += domain_AssemblyResolve;
		}

        private static Assembly domain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            Assembly assembly = null;
            // Only names recorded by LoadReferences are answered. The reflection-only copy's
            // location is loaded again for execution, and any other name returns null so normal
            // resolution continues.
            return _loadedAssemblies.TryGetValue(args.Name, out assembly) ? Assembly.LoadFile(assembly.Location) : null;
        }

	    public static void LoadReferences() {
			foreach(var r in _references) {
				var loaded = Assembly.ReflectionOnlyLoadFrom(r);
				var assemblyName = loaded.GetName().FullName;
				if(!_loadedAssemblies.ContainsKey(assemblyName))
					_loadedAssemblies.Add(assemblyName, loaded);
			}
		}

		public static void AddReference(Assembly asm) {
			if(!_references.Contains(asm.Location)) {
				_references.Add(asm.Location);

				foreach(var name in asm.GetReferencedAssemblies())
					AddReference(name);
			}
		}

		public static void AddReference(AssemblyName asmname) {
			AddReference(Assembly.Load(asmname));
		}

		/// <summary>
		/// A path string is added as given, without loading it or following its references.
		/// </summary>
		public static void AddReference(string assembly) {
			if (!_references.Contains(assembly)) {
				_references.Add(assembly);
			}
		}
	}
}
