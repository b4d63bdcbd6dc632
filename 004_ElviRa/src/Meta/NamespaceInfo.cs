/*
 * Reports the namespace this class is declared in, read from its type at each call.
 */
using System.Diagnostics.CodeAnalysis;

namespace ElviRa.Meta {
	[SuppressMessage("Microsoft.Naming", "CA1724:TypeNamesShouldNotMatchNamespaces")]
	public sealed class NamespaceInfo {
		public static string Namespace {
			get { return typeof (NamespaceInfo).Namespace; }
		}
	}
}
