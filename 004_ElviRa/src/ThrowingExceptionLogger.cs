/*
 * Logs nothing: every exception passed to Log is thrown back at the caller.
 */
using System;

namespace ElviRa {
    public class ThrowingExceptionLogger : IExceptionLogger {
        public void Log(Exception e) {
            throw e;
        }
    }
}
