/*
 * Gathers C# source text and namespaces of loaded assemblies, compiles the source in memory
 * against every path ReferenceManager holds, and exposes the resulting types. Adding code, a file
 * or a namespace drops the compiled result and the type list, so the next read of Types compiles
 * again. Compile errors are collected into one MultiException, and nothing is cached after a
 * failure.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.CodeDom.Compiler;
using System.Reflection;
using System.IO;
using Microsoft.CSharp;

namespace ElviRa.EntityStorage.Generator {
	public class CSInterfaceReader {
		private readonly List<string> _code = new List<string>();
		private readonly List<KeyValuePair<Assembly, string>> _namespaces = new List<KeyValuePair<Assembly, string>>();

		private IEnumerable<Type> _types;
		private CompilerResults _interfaceResults;

		/// <summary>
		/// Cached after first access; AddCode, AddFile and AddNamespace clear the compiled assembly
		/// and this list, so the types are read again.
		/// </summary>
		public IEnumerable<Type> Types {
			get {
				if(_types == null)
					_types = GetCompiledTypes(CompileInterfaceAssembly());

				return _types;
			}
		}

		public void AddCode(string csharp) {
			MarkInterfaceAssemblyDirty();
			_code.Add(csharp);
		}

		public void AddFile(string file) {
			MarkInterfaceAssemblyDirty();
			_code.Add(File.ReadAllText(file));
		}

		public void AddNamespace(Assembly asm, string ns) {
			MarkInterfaceAssemblyDirty();
			ReferenceManager.AddReference(asm);
			_namespaces.Add(new KeyValuePair<Assembly, string>(asm, ns));
		}

		private static CompilerParameters GetCompilerParameters() {
			var cp = new CompilerParameters { GenerateInMemory = true };

			foreach(var a in ReferenceManager.References)
				cp.ReferencedAssemblies.Add(a);

			return cp;
		}

		private CompilerResults CompileInterfaceAssembly() {
			// With no source added, nothing is compiled and null is returned, so Types then lists
			// only the types from the added namespaces.
			if(_interfaceResults == null && _code.Count > 0) {
				var compiler = new CSharpCodeProvider();
				var parms = GetCompilerParameters();

				_interfaceResults = compiler.CompileAssemblyFromSource(parms, _code.ToArray());

				if(_interfaceResults.Errors.HasErrors) {
					var multiex = new MultiException();
					foreach(CompilerError error in _interfaceResults.Errors)
						multiex.Add(new ApplicationException(error.ToString()));

					// The results are cleared before throwing, so a later read retries the compile
					// rather than reusing a failed result.
					_interfaceResults = null;
					throw multiex;
				}
			}

			return _interfaceResults;
		}

		private void MarkInterfaceAssemblyDirty() {
			_interfaceResults = null;
			_types = null;
		}

		private IList<Type> GetCompiledTypes(CompilerResults results) {
			var types = new List<Type>();
			if(results != null)
				types.AddRange(results.CompiledAssembly.GetTypes());

			foreach(var ns in _namespaces)
				types.AddRange(from t in ns.Key.GetTypes() where t.Namespace == ns.Value select t);

			return types;
		}
	}
}
