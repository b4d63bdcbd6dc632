using System;

namespace ElviRa.EntityStorage
{
    /// <summary>
    /// Exception class for EntityStorage.  This occurs when duplicate object IDs are encountered
    /// while parsing or manipulation data
    /// </summary>
    public class DuplicateKeyException : EntityException
    {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="message">Exception message terminating from the parsing or manipulation</param>
        public DuplicateKeyException(string message) : base(message)
        {
        }
    }
}
