/*
 * Exception that carries a message and, optionally, an inner exception, with no further state.
 */
using System;
using System.Runtime.CompilerServices;

namespace ElviRa.Data {
    public class UniquenessException : Exception {
        public UniquenessException(string message) : base(message) { }

        public UniquenessException(string message, Exception inner) : base(message, inner) { }
    }

}
