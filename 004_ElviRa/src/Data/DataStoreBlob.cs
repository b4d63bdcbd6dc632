/*
 * Wraps the metadata of a stored blob so its bytes can be fetched from the store in two ways.
 * ReadTo streams them straight into a caller's writable stream. Data reads the whole blob once
 * into an in-memory buffer sized from the metadata, and later reads reuse that buffer.
 */
using System;
using System.Globalization;
using System.IO;
using ElviRa.Relational;

namespace ElviRa.Data {
    internal class DataStoreBlob : Blob {
        private readonly IDataStore _store;
        private readonly BlobInfo _info;
        private MemoryStream _stream;

        public DataStoreBlob(IDataStore store, BlobInfo info) {
            _store = store;
            _info = info;
        }

        public int ID { get { return _info.ID; } }

        public void ReadTo(Stream destination) {
            if(!destination.CanWrite) {
                throw new ArgumentException("Cannot write to destination stream");
            }

            _store.ReadBlob(_info, destination);
        }

        public Stream Data { get {
            if (_stream == null) {
                _stream = new MemoryStream(_info.Size);
                _store.ReadBlob(_info, _stream);
            }

            // Rewinds on every access, so each caller reads the shared buffer from the start.
            _stream.Seek(0, SeekOrigin.Begin);
            return _stream;

        }}

        public int Size { get { return _info.Size; } }

        public string CacheKey { get { return _info.ID.ToString(CultureInfo.InvariantCulture); } }

        public string ContentType { get; set; }
    }
}
