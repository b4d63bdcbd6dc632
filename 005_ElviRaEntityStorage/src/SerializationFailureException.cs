using System;

namespace ElviRa.EntityStorage
{
    /// <summary>
    /// Exception that occurs when the serialization of a file fails
    /// </summary>
    public class SerializationFailureException : EntityException
    {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="inner">Exception causing the SerializationFailureException exception to be thrown</param>
        public SerializationFailureException(Exception inner)
            : base("Serialization failed", inner)
        {
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="message">Message to include in exception</param>
        public SerializationFailureException(string message)
            : base(message)
        {
        }
    }
}
