/*
 * Signed ticket carrying an authenticator identity, member ID and principal. The signing
 * constructor stamps issue and expiry times in UTC and signs the fields with HMAC-SHA256 under the
 * given key; ToBinary writes the same fields followed by a one-byte length and the signature, and
 * the byte[] constructor reads them back in that order. A ticket read from bytes is not checked on
 * load; Verify compares the authenticator, the expiry and a freshly computed signature.
 */
using System;
using System.IO;
using System.Security;
using System.Security.Cryptography;

namespace ElviRa.Security {
	public sealed class Ticket {
		private static readonly DateTime MaxValueUtc = DateTime.SpecifyKind(DateTime.MaxValue, DateTimeKind.Utc);

		private readonly string _authenticatoridentity;
		private readonly int _memberid;
		private readonly string _principal;
		private readonly DateTime _issued;
		private readonly DateTime _expires;
		private readonly byte[] _signature;

		public Ticket(string authenticator, int memberid, string principal, TimeSpan lifespan, byte[] signingkey) {
			_authenticatoridentity = authenticator;
			_memberid = memberid;
			_principal = principal;
			_issued = DateTime.UtcNow;
			// Adding TimeSpan.MaxValue to a date would throw, so an unlimited lifespan pins expiry
			// to the UTC maximum date.
			_expires = lifespan == TimeSpan.MaxValue ? MaxValueUtc : _issued.Add(lifespan);
			_signature = GenerateSignature(signingkey);
		}

		public Ticket(byte[] binary) {
			try {
				using (MemoryStream s = new MemoryStream(binary, false))
				using (BinaryReader r = new BinaryReader(s)) {
					_authenticatoridentity = r.ReadString();
					_memberid = r.ReadInt32();
					_principal = r.ReadString();
					_issued = new DateTime(r.ReadInt64(), DateTimeKind.Utc);
					_expires = new DateTime(r.ReadInt64(), DateTimeKind.Utc);
					int length = r.ReadByte();
					_signature = r.ReadBytes(length);
				}
			} catch {
				throw new SecurityException("Violation'Authentication'InvalidTicket");
			}
		}

		/// <summary>
		/// Field order here must match the byte[] constructor. With append null the bytes are the
		/// signed payload; the string fields must be non-null, since BinaryWriter rejects null
		/// strings.
		/// </summary>
		private byte[] GetBytes(byte[] append = null) {
			using (MemoryStream s = new MemoryStream(1024))
			using (BinaryWriter w = new BinaryWriter(s)) {
				w.Write(_authenticatoridentity);
				w.Write(_memberid);
				w.Write(_principal);
				w.Write(_issued.Ticks);
				w.Write(_expires.Ticks);
				if (append != null) {
					w.Write((byte)append.Length);
					w.Write(append);
				}
				byte[] bytes = new byte[s.Length];
				// GetBuffer returns the whole backing array, which can be longer than the written
				// data, so only s.Length bytes are copied.
				Buffer.BlockCopy(s.GetBuffer(), 0, bytes, 0, bytes.Length);
				return bytes;
			}
		}

		private byte[] GenerateSignature(byte[] key) {
			using (HMACSHA256 hmac = new HMACSHA256(key)) {
				return hmac.ComputeHash(GetBytes(null));
			}
		}

        public bool Verify(string authenticatoridentity, byte[] signingkey) {
            if (_authenticatoridentity != authenticatoridentity)
                return false;

            if (_expires < DateTime.UtcNow)
                return false;

            byte[] sig = GenerateSignature(signingkey);
            return Compare.Equal(_signature, sig);
        }

		public string AuthenticatorIdentity {
			get { return _authenticatoridentity; }
		}

		public int MemberID {
			get { return _memberid; }
		}

		public string Principal {
			get { return _principal; }
		}

		public DateTime Issued {
			get { return _issued; }
		}

		public DateTime Expires {
			get { return _expires; }
		}

		public byte[] ToBinary() {
			return GetBytes(_signature);
		}

		public override string ToString() {
			return string.Format("{0};{1};{2};{3:o};{4:o};{5}",
				_authenticatoridentity, _memberid, _principal, _issued, _expires, System.Text.Hex.Encode(_signature));
		}

		/// <summary>
		/// Hashes only the signature, which equal tickets share.
		/// </summary>
		public override int GetHashCode() {
			return HashCode.HashBytes(_signature);
		}

		public override bool Equals(object obj) {
			return this == (obj as Ticket);
		}

		public static bool operator==(Ticket t1, Ticket t2) {
			if (ReferenceEquals(t1, t2)) return true;
			if (ReferenceEquals(t1, null) || ReferenceEquals(t2, null)) return false;
			return t1._authenticatoridentity == t2._authenticatoridentity
				&& t1._memberid == t2._memberid
				&& t1._principal == t2._principal
				&& t1._issued == t2._issued
				&& t1._expires == t2._expires
				&& Compare.Equal(t1._signature, t2._signature);
		}

		public static bool operator !=(Ticket t1, Ticket t2) {
			return !(t1 == t2);
		}
	}
}
