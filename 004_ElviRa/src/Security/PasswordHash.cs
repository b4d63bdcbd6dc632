using System;
using System.Security.Cryptography;
using System.Text;
using ElviRa.Utility;

namespace ElviRa.Security {
    public class PasswordHash {
        private static readonly RandomNumberGenerator _rng = new RNGCryptoServiceProvider();
        private static readonly HashAlgorithm _hasher = new MD5Managed();
        private static readonly int DigestSize = _hasher.HashSize/8;

        private readonly byte[] _digest;
        private readonly byte[] _salt;

        public PasswordHash(string password) : this(password, 4) { }

        public PasswordHash(string password, int saltsize) {
            if (password == null) {
                throw new ArgumentNullException("password", "Password cannot be null.");
            }
            if (saltsize < 0 || saltsize > 255) {
                throw new ArgumentOutOfRangeException("saltsize", saltsize, "Must be in the range 0-255.");
            }
            _salt = new byte[saltsize];
            lock (_rng) {
                _rng.GetBytes(_salt);
            }
            _digest = ComputeDigest(password, _salt);
        }

        public PasswordHash(byte[] hash) {
            if (hash == null) {
                throw new ArgumentNullException("hash", "Hash cannot be null.");
            }
            int saltsize = hash[0];
            if (hash.Length < 1 + saltsize + DigestSize) {
                throw new ArgumentException("Hash length is too short.", "hash");
            }
            _salt = new byte[saltsize];
            Buffer.BlockCopy(hash, 1, _salt, 0, saltsize);
            _digest = new byte[DigestSize];
            Buffer.BlockCopy(hash, 1 + saltsize, _digest, 0, DigestSize);
        }

        public byte[] Hash {
            get {
                byte[] result = new byte[1 + _salt.Length + _digest.Length];
                result[0] = (byte) _salt.Length;
                Buffer.BlockCopy(_salt, 0, result, 1, _salt.Length);
                Buffer.BlockCopy(_digest, 0, result, 1 + _salt.Length, _digest.Length);
                return result;
            }
        }

        public bool Matches(string password) {
            byte[] digest = ComputeDigest(password, _salt);
            return Compare.Equal(digest, _digest);
        }

        private static byte[] ComputeDigest(string password, byte[] salt) {
            // We need to put the salt at the end, but Encoding.GetPreamble inserts
            // unwanted bytes in between the password and salt.
            int byteslength = Encoding.Unicode.GetByteCount(password);
            byte[] bytes = new byte[byteslength + salt.Length];
            Encoding.Unicode.GetBytes(password, 0, password.Length, bytes, 0);
            Buffer.BlockCopy(salt, 0, bytes, byteslength, salt.Length);

            lock (_hasher) {
                return _hasher.ComputeHash(bytes);
            }
        }
    }
}
