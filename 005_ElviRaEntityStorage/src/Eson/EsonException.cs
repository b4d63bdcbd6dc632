/*
 * An EntityException subtype in the Eson namespace whose three constructors pass the message and
 * inner exception unchanged to the base.
 */
using System;

namespace ElviRa.EntityStorage.Eson
{
    public class EsonException : EntityException
    {
        public EsonException(string message, Exception innerException) : base(message, innerException)
        {
        }

        public EsonException(string message) : base(message)
        {
        }

        public EsonException()
        {
        }
    }
}
