using System;
using System.IO;
using System.Security;
using System.Security.Cryptography;
using System.Threading;
using System.Web.Security;
using ElviRa.Utility;

namespace ElviRa.Security {
    public sealed class PasswordResetTicket {
        private static HashAlgorithm _hasher;

        private readonly int _userId;
        private readonly DateTime _expiration;
        private readonly byte[] _signature;

        public PasswordResetTicket(byte[] signingKey, int userId)
            : this(signingKey, userId, TimeSpan.MaxValue) { }

        public PasswordResetTicket(byte[] signingKey, int userId, TimeSpan lifespan) {
            if (lifespan == TimeSpan.MaxValue) {
                lifespan = new TimeSpan(1, 0, 0, 0); // one day
            }
            _userId = userId;
            _expiration = DateTime.UtcNow.Add(lifespan);
            _signature = GenerateSignature(signingKey);
        }

        public PasswordResetTicket(byte[] binary) {
            try {
                using (MemoryStream stream = new MemoryStream(binary, false)) {
                    using (BinaryReader reader = new BinaryReader(stream)) {
                        _userId = reader.ReadInt32();
                        _expiration = new DateTime(reader.ReadInt64(), DateTimeKind.Utc);
                        int signaturesize = reader.ReadByte();
                        _signature = reader.ReadBytes(signaturesize);
                    }
                }
            }
            catch {
                throw new SecurityException("Violation'Authentication'InvalidTicket");
            }
        }
        public int UserId {
            get { return _userId; }
        }

        private static HashAlgorithm HasherInstance {
            get { return Interlocked.Exchange(ref _hasher, null) ?? new SHA256Managed(); }
            set {
                if (Interlocked.CompareExchange(ref _hasher, value, null) != null) {
                    value.Dispose();
                }
            }
        }

        private byte[] GetBytes(byte[] append) {
            using (MemoryStream stream = new MemoryStream(1024)) {
                using (BinaryWriter writer = new BinaryWriter(stream)) {
                    writer.Write(_userId);
                    writer.Write(_expiration.Ticks);
                    writer.Write((byte)append.Length);
                    writer.Write(append);
                    //keys = userid(4) + expiration(8) + append.length(1) + append
                    byte[] bytes = new byte[stream.Length];
                    Buffer.BlockCopy(stream.GetBuffer(), 0, bytes, 0, bytes.Length);
                    return bytes;
                }
            }
        }

        public byte[] GetBytes() {
            return GetBytes(_signature);
        }

        public override int GetHashCode() {
            return HashCode.HashBytes(_signature);
        }

        public bool Verify(byte[] signingkey) {
            if (_expiration < DateTime.UtcNow) {
                return false;
            }
            byte[] generatedSignature = GenerateSignature(signingkey);
            return Compare.Equal(_signature, generatedSignature);
        }

        private byte[] GenerateSignature(byte[] key) {
            byte[] bytes = GetBytes(key);
            HashAlgorithm hasher = HasherInstance;
            try {
                return hasher.ComputeHash(bytes);
            } finally {
                HasherInstance = hasher;
            }
        }
    }
}
