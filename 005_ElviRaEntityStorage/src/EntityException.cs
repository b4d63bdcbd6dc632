using System;

namespace ElviRa.EntityStorage
{
    /// <summary>
    /// Exception thrown when EntityStorage encounters a problem persisting, retrieving or mutating data
    /// </summary>
    public class EntityException : ApplicationException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="message">Exception messge</param>
        /// <param name="innerException">Inner exception generating this exception</param>
        public EntityException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="message">Exception messge</param>
        public EntityException(string message)
            : base(message)
        {
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        public EntityException() 
            : base() 
        {
        }
    }
}
