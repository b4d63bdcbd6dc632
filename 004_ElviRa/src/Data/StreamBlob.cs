/*
 * Adapts an already-open readable stream to the Blob shape. ReadTo copies from wherever the source
 * currently stands, Data hands back that same stream, and CacheKey is always null.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.IO;

namespace ElviRa.Data {
    public class StreamBlob : Blob {
        private readonly Stream _source;
        private readonly int _size;

        /// <summary>
        /// When no length is given, Size reports int.MaxValue.
        /// </summary>
        public StreamBlob(Stream source) : this(source, int.MaxValue) {}

        public StreamBlob(Stream source, int size) {
            if(!source.CanRead) {
                throw new ArgumentException("Cannot read from source stream");
            }

            _source = source;
            _size = size;
        }

        public void ReadTo(Stream destination) {
            StreamCopier.CopyStream(_source, destination);
        }

        public Stream Data { get { return _source; } }

        public int Size { get { return _size; } }

        public string CacheKey { get { return null; } }

        public string ContentType { get; set; }
    }
}
