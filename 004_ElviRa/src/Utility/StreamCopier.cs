using System.IO;

namespace ElviRa {
	public static class StreamCopier {
		public static void CopyStream(Stream source, Stream destination) {
			byte[] buffer = new byte[81920];
			int read;
			while ((read = source.Read(buffer, 0, buffer.Length)) > 0)
				destination.Write(buffer, 0, read);
		}
	}
}
