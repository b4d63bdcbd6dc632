using System;
using System.Security.Cryptography;
using System.Text;

namespace ElviRa.Utility {
	/// <summary>
	/// Name-based GUIDs (RFC 4122 version 5): the same namespace and name always give the same GUID.
	/// </summary>
	public static class StableGuid {
		public static Guid Create(Guid ns, string name) {
			byte[] nsbytes = ns.ToByteArray();
			SwapByteOrder(nsbytes);
			byte[] namebytes = Encoding.UTF8.GetBytes(name);
			byte[] hash;
			using (SHA1 sha1 = SHA1.Create()) {
				sha1.TransformBlock(nsbytes, 0, nsbytes.Length, null, 0);
				sha1.TransformFinalBlock(namebytes, 0, namebytes.Length);
				hash = sha1.Hash;
			}
			byte[] guid = new byte[16];
			Array.Copy(hash, guid, 16);
			guid[6] = (byte)((guid[6] & 0x0F) | 0x50);
			guid[8] = (byte)((guid[8] & 0x3F) | 0x80);
			SwapByteOrder(guid);
			return new Guid(guid);
		}

		// Guid.ToByteArray keeps the first three fields little-endian; the RFC hashes them big-endian.
		private static void SwapByteOrder(byte[] g) {
			Swap(g, 0, 3);
			Swap(g, 1, 2);
			Swap(g, 4, 5);
			Swap(g, 6, 7);
		}

		private static void Swap(byte[] g, int a, int b) {
			byte t = g[a];
			g[a] = g[b];
			g[b] = t;
		}
	}
}
