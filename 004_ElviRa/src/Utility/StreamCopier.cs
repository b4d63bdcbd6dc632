/*
 * Copies what remains of the source stream, from its current position, into the destination.
 */
using System.IO;

namespace ElviRa {
	public static class StreamCopier {
		public static void CopyStream(Stream source, Stream destination) {
			source.CopyTo(destination);
		}
	}
}
