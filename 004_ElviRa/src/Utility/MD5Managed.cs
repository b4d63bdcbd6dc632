using System.Security.Cryptography;

namespace ElviRa.Utility {
	/// <summary>
	/// Standard MD5, so digests stored by earlier versions still match.
	/// </summary>
	public sealed class MD5Managed : MD5 {
		private readonly MD5 _md5 = MD5.Create();

		public override void Initialize() {
			_md5.Initialize();
		}

		protected override void HashCore(byte[] array, int offset, int count) {
			_md5.TransformBlock(array, offset, count, null, 0);
		}

		protected override byte[] HashFinal() {
			_md5.TransformFinalBlock(new byte[0], 0, 0);
			byte[] hash = _md5.Hash;
			_md5.Initialize();
			return hash;
		}
	}
}
