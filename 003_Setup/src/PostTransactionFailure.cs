/*
 * Exception that prefixes a rerun-setup notice to the message and keeps the inner cause.
 */
using System;

namespace Setup
{
    public class PostTransactionFailure : Exception
    {
        public PostTransactionFailure(string message, Exception inner) : base("An error occurred during execution; you will need to run setup again.\r\n" + message, inner) { }
    }
}
