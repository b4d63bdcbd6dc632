/*
 * A contract that parses JSON from a string, a Stream or a TextReader into an untyped object.
 */
using System.IO;

namespace ElviRa.Utility {
	public interface IJsonParser {
		object Parse(string json);
		object Parse(Stream stream);
		object Parse(TextReader reader);
	}
}
